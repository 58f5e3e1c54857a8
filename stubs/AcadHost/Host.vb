' Stand-in for the AutoCAD host program. It opens a drawing, loads a plug-in and finds its members
' by their LispFunction / CommandMethod attributes, makes one instance of each plug-in class for the
' document, and runs a script the way an AutoCAD script runs:
'   (setq *sym* value)   sets a Lisp symbol of the document
'   (name args...)       calls the LispFunction of that name and prints T or nil
'   NAME                 runs that command
' Every other line answers the prompts the plug-in asks, in order; after the script, prompts read
' standard input. Arguments are marshalled as AutoLISP does (see Lisp.Marshal).
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime

Public Module Host

    ''' <summary>Script lines first, then standard input.</summary>
    Public Class ScriptReader
        Inherits TextReader
        Public ReadOnly Lines As New Queue(Of String)
        Public Overrides Function ReadLine() As String
            If Lines.Count > 0 Then Return Lines.Dequeue()
            Return Console.In.ReadLine()
        End Function
    End Class

    Public Function Main(args As String()) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: AcadHost <plug-in.dll> <drawing> <script>")
            Return 2
        End If
        Dim doc = Application.DocumentManager.Open(args(1))
        Dim reader As New ScriptReader()
        For Each l In File.ReadAllLines(args(2))
            reader.Lines.Enqueue(l)
        Next
        doc.Editor.Input = reader
        Run(Assembly.LoadFrom(args(0)), doc, reader)
        Return 0
    End Function

    Public Sub Run(plugin As Assembly, doc As Document, reader As ScriptReader)
        Dim functions As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        Dim commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        For Each t In plugin.GetTypes()
            For Each m In t.GetMethods()
                For Each a As LispFunctionAttribute In m.GetCustomAttributes(GetType(LispFunctionAttribute), False)
                    functions(a.GlobalName) = m
                Next
                For Each a As CommandMethodAttribute In m.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                    commands(a.GlobalName) = m
                Next
            Next
        Next
        Dim instances As New Dictionary(Of Type, Object)
        Dim invoke = Function(m As MethodInfo, a As Object()) As Object
                         Dim target As Object = Nothing
                         If Not m.IsStatic AndAlso Not instances.TryGetValue(m.DeclaringType, target) Then
                             target = Activator.CreateInstance(m.DeclaringType)
                             instances(m.DeclaringType) = target
                         End If
                         Return m.Invoke(target, a)
                     End Function

        While reader.Lines.Count > 0
            Dim line = reader.Lines.Dequeue().Trim()
            If line = "" OrElse line.StartsWith(";") Then Continue While
            Try
                If line.StartsWith("(") OrElse line.StartsWith("'(") Then
                    ' A form may run over several lines until its parentheses close.
                    While Not Lisp.Balanced(line) AndAlso reader.Lines.Count > 0
                        line &= " " & reader.Lines.Dequeue()
                    End While
                    Dim form = CType(Lisp.Read(line), List(Of Object))
                    Dim name = CStr(form(0))
                    If name.ToLowerInvariant() = "setq" Then
                        doc.SetLispSymbol(CStr(form(1)), Lisp.Value(form(2)))
                        Console.WriteLine(Lisp.Show(form(2)))
                    ElseIf functions.ContainsKey(name) Then
                        Dim rb As New ResultBuffer(form.Skip(1).SelectMany(AddressOf Lisp.Marshal).ToArray())
                        Dim result = CType(invoke(functions(name), {rb}), ResultBuffer)
                        Dim isNil = result Is Nothing OrElse result.AsArray()(0).TypeCode = LispDataType.Nil
                        Console.WriteLine(If(isNil, "nil", "T"))
                    Else
                        Console.WriteLine("; error: no function definition: " & name.ToUpperInvariant())
                    End If
                ElseIf commands.ContainsKey(line) Then
                    Console.WriteLine("Command: " & line.ToUpperInvariant())
                    invoke(commands(line), New Object() {})
                Else
                    Console.WriteLine("Unknown command """ & line.ToUpperInvariant() & """.")
                End If
            Catch ex As TargetInvocationException
                Console.WriteLine("Exception in " & line & ": " & ex.InnerException.GetType().Name & ": " & ex.InnerException.Message)
            Catch ex As System.Exception
                Console.WriteLine("; error: " & ex.Message)
            End Try
        End While
    End Sub

End Module
