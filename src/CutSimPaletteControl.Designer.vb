Partial Public Class CutSimPaletteControl
    Inherits UserControl

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _created Then
            Try
                CutSim_Destroy()
            Finally
                _created = False
                _logDelegate = Nothing
                _eventDelegate = Nothing
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly _viewport As Panel
    Private ReadOnly _toolbar As ToolStrip
    Private _status As ToolStripLabel
    Private _toolLabel As ToolStripLabel
    Private _speed As TrackBar
    Private _speedValue As ToolStripLabel

End Class
