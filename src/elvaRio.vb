' Declares the shared instance state of a partial AutoCAD command class and two commands that
' launch external simulators. The fields hold drawing handles, unit and precision settings, tool
' and machine-head tracking, cut-block points, extents and collections of CL data, so every member
' of the partial class can read and write them. MACHSIM runs a batch file named from the _FileLoc
' and _FileName fields, so those fields must be set before it is called. CUTBLKSIM ignores those
' fields and builds a simulator command line from SurfCutData instead, so that property must be
' assigned first.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports System
Imports System.IO
Imports System.Runtime.InteropServices.Marshal

Partial Public Class elvaRio

    ''' <summary>
    ''' Declared without an As clause, so the field's type is Object and it holds the path string at
    ''' runtime.
    ''' </summary>
    Private MachineDir = "C:\Users\Public\Documents\CIM-Tech.Com\CutSim\mwsimfiles\xml\"

    ''' <summary>
    ''' These drawing, editor, table and transaction handles are only declared here and stay Nothing
    ''' until a member assigns them.
    ''' </summary>
    Dim DB As Database
    Dim DWG As Document
    Dim ED As Editor
    Dim LT As LayerTable
    Dim PSR As PromptSelectionResult
    Dim TransMan As TransactionManager
    Dim Trans As Transaction
    Dim BT As BlockTable
    Dim BTR As BlockTableRecord

    Dim _FileLoc As String
    Dim _FileName As String
    Dim _FileExt As String
    Dim _Metric As Boolean
    Dim _Machine As String
    Dim _Units As Double
    ''' <summary>
    ''' A double-quote character, used to wrap file paths in command-line arguments so paths
    ''' containing spaces stay one token.
    ''' </summary>
    Dim _quote As String = Chr(34)
    Dim _OperationNumber As Integer
    Dim _BlkNumber As Integer
    Dim _FeedRate As Integer
    Dim _RapidRate As Integer
    Dim _MotionMode As String
    Dim _CutComp As String
    Dim _CutCompOn As Boolean
    Dim _CutCompInProgress As Boolean
    Dim _LastCutCompOutput As String = ""
    Dim _ToolChangeRequired As Boolean = False
    Dim _BinaryDrillChangeRequired As Boolean = False
    Dim _SlaveDrillChangeRequired As Boolean = False
    Dim _PrevBinaryDrills As String = ""
    ''' <summary>
    ''' Starts as a pair of empty strings rather than Nothing, so it can be read before any tool
    ''' data has been stored.
    ''' </summary>
    Dim _PrevToolXData As Tuple(Of String, String) = Tuple.Create("", "")

    Dim _Decs As Integer
    Dim _DecsStr As String

    Dim _Tol As Double
    Dim _Aaxis As Double
    Dim _Baxis As Double
    Dim _Caxis As Double
    Dim _sawAaxis As Double
    Dim _sawBaxis As Double
    Dim _sawCaxis As Double
    Dim _CutDepth As Double

    Dim _CutterType As String
    Dim _LastEndPt As Point3d
    Dim _LastStrPt As Point3d
    Dim _LastPt As Point3d
    Dim _Zero As String

    Dim _XDIM As Double
    Dim _YDIM As Double
    Dim _ZDIM As Double
    Dim _ORIGIN As Point3d
    Dim _DisplayCLOnly As Boolean
    Dim _ShiftX As Double = 0
    Dim _ShiftY As Double = 0
    Dim _InAutomation As Boolean
    Dim _StockDefined As Boolean
    Dim _WorkPieceDefined As Boolean

    Dim _IndexFeedRate As Double
    Dim _MachineAccelerationRate As Double
    Dim _HolderFactor As Double
    Dim _ArborFactor As Double

    Dim _MachineInformation As MachineInformation

    Dim _DrillDiameters As Collection

    Dim _InPlanView As Boolean
    Dim _OriginalView As ViewTableRecord
    Dim _NewView As ViewTableRecord

    Dim _ZalrelioCLDataInx As Integer

    Dim _FromSurfCut As Boolean
    Dim _SurfCutData As SurfCutDataStruc

    Dim _NoXMLVersion As Boolean

    Dim _DrillBlockSS As SelectionSet
    Dim _HasDrillBlock As Boolean

    Dim _CornerOfNest_X As Double
    Dim _CornerOfNest_Y As Double
    Dim _CornerOfNest_Z As Double

    Dim _MaterialXdim As String
    Dim _MaterialYdim As String
    Dim _MaterialThk As String

    Dim _CutBlksStart As Boolean = True

    Dim _CutBlkEndPt As Point3d
    Dim _CutBlkStrPt As Point3d

    Dim _NextCutBlkStrPt As Point3d
    Dim _NextCutBlkAvailable As Boolean
    Dim _OnStartOfCutBlk As Boolean

    Dim _FourAxisCut As Boolean

    Dim _SheetOriginCorner As Integer

    Dim _minX As Double
    Dim _maxX As Double
    Dim _minY As Double
    Dim _maxY As Double
    Dim _minZ As Double
    Dim _maxZ As Double


    Dim _ZalrelioCLDataCol As Collection
    Dim _MWCLDataCol As Collection
    Dim _CutBlkDataCol As Collection

    Dim _Stock As Stock
    Dim _CurrentTool As MWTool
    Dim _LastTool As MWTool
    Dim _PreviousHead As MachineHead
    Dim _CurrentHead As MachineHead

    Dim _FirstTime As Boolean = True
    ''' <summary>
    ''' Each key maps to a tool paired with a list of string rows; the map is created in the
    ''' constructor.
    ''' </summary>
    Dim toolDictionary As Dictionary(Of String, Tuple(Of MWTool, List(Of List(Of String))))

    Dim operationRowsInserted As Boolean = False

    Dim lastMove As String = ""
    Dim lastMoveType As String = ""
    Dim slaveData As List(Of String) = Nothing
    Dim binaryDrills As String = ""
    Dim xDataDepth As String = ""

    Dim Axis5On As Boolean = False
    Dim NutatedAngles As Boolean = False

    ''' <summary>
    ''' Only toolDictionary is created here; the Collection fields and the other object fields
    ''' remain Nothing after construction.
    ''' </summary>
    Public Sub New()
        toolDictionary = New Dictionary(Of String, Tuple(Of MWTool, List(Of List(Of String))))
    End Sub

    Public Property FromSurfCut As Boolean
        Get
            Return _FromSurfCut
        End Get
        Set(value As Boolean)
            _FromSurfCut = value
        End Set
    End Property

    Public Property SurfCutData As SurfCutDataStruc
        Get
            Return _SurfCutData
        End Get
        Set(value As SurfCutDataStruc)
            _SurfCutData = value
        End Set
    End Property


    ''' <summary>
    ''' Runs only when both fields are non-empty; in VB a Nothing string compares equal to "", so
    ''' unset fields also skip the launch. The path is built by plain concatenation, so _FileLoc
    ''' must end with a separator. For example, _FileLoc "C:/jobs/" and _FileName "part1" become
    ''' "C:\jobs\part1.bat", run with C:\jobs\ as the working directory.
    ''' </summary>
    <CommandMethod("MACHSIM")>
    Public Sub MachSim()

        If _FileLoc <> "" And _FileName <> "" Then
            _FileLoc = _FileLoc.Replace("/", "\")
            Dim startInfo As ProcessStartInfo = New ProcessStartInfo(_FileLoc + _FileName + ".bat", "") With {
                .WorkingDirectory = _FileLoc
            }
            ' Process.Start can return Nothing, which the null-conditional call tolerates. Dispose
            ' only releases the process handle; the batch file keeps running and is not awaited.
            Process.Start(startInfo)?.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' These locals shadow the class fields of the same names, so this command reads only
    ''' SurfCutData and leaves the MACHSIM fields unchanged.
    ''' </summary>
    <CommandMethod("CUTBLKSIM")>
    Public Sub CUTBLKSIM()

        Dim CutSimDir As String = "C:\Users\Public\Documents\CIM-Tech.Com\CutSim"
        Dim _FileLoc As String = SurfCutData.FileLoc
        Dim _FileName As String = SurfCutData.FileName
        Dim _Metric As Boolean = SurfCutData.metric

        ' When the install directory is missing, the command does nothing and reports nothing.
        If Directory.Exists(CutSimDir) Then
            Dim cStr1 As String = "-mwsimwrkdir" & " " & CutSimDir & "\mwsimfiles\"

            Dim cStr2 As String
            ' Unit mode selects both the starting machine definition here and the part tolerance
            ' below: 0.0500 for metric and 0.0010 for inch.
            If _Metric Then
                cStr2 = "-initial_machine NoMachine_metric"
            Else
                cStr2 = "-initial_machine NoMachine_inch"
            End If

            ' The workpiece, stock and CL files share one base name and differ by suffix. For
            ' example, FileLoc "D:\out\" and FileName "p1" give "D:\out\p1_wp.stl",
            ' "D:\out\p1_sk.stl" and "D:\out\p1.cl".
            Dim cStr3 As String = "-stl" & " " & _quote & _FileLoc & _FileName + "_wp.stl" & _quote
            Dim cStr4 As String = "-stock" & " " & _quote & _FileLoc & _FileName + "_sk.stl" & _quote

            Dim cStr5 As String = "-mwsim" & " " & _quote & _FileLoc & _FileName + ".cl" & _quote

            Dim cStr6 As String
            If _Metric Then
                cStr6 = "-part_tol 0.0500"
            Else
                cStr6 = "-part_tol 0.0010"
            End If

            Dim cStr7 As String = "-part_offset 0.0"

            Dim cStr8 As String = "-between_moves_coll_check  1"
            Dim cStr9 As String = "-between_moves_coll_check_for_rapid_moves  1"

            Dim cStr11 As String = "-verifier  " & CutSimDir & "\Release\mwVerifier.dll"
            Dim cStr12 As String = "-verifiergui  " & CutSimDir & "\Release\mwVerifierGui.dll"
            Dim cStr13 As String = "-verifiergui_resource_file  " & CutSimDir & "\Release\mwVerifierGUI_res.dll"

            ' Arguments are joined with single spaces. The job's paths are quoted; CutSimDir is
            ' not, so it must contain no spaces or the simulator receives split tokens.
            Dim cStrs As String = cStr1 & " " &
                              cStr2 & " " &
                              cStr3 & " " &
                              cStr4 & " " &
                              cStr5 & " " &
                              cStr6 & " " &
                              cStr7 & " " &
                              cStr8 & " " &
                              cStr9 & " " &
                              cStr11 & " " &
                              cStr12 & " " &
                              cStr13

            Dim startInfo2 As ProcessStartInfo = New ProcessStartInfo(CutSimDir & "\Release\CimMachineSimExe.exe", cStrs) With {
                .WorkingDirectory = _FileLoc
            }

            ' The simulator is started without waiting for it to finish, and disposing it only
            ' frees the handle.
            Dim CutSim As Process = Process.Start(startInfo2)
            CutSim?.Dispose()

        End If

    End Sub

End Class
