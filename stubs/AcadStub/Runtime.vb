' Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime: the AutoLISP data type codes and the attributes that
' name a plug-in's commands and AutoLISP functions. AutoCAD itself can't be had here.
Namespace Autodesk.AutoCAD.Runtime

    Public Enum LispDataType
        [Double] = 5001
        Int16 = 5003
        Text = 5005
        Point3d = 5009
        Int32 = 5010
        ListBegin = 5016
        ListEnd = 5017
        Nil = 5019
        T_atom = 5021
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class LispFunctionAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

End Namespace
