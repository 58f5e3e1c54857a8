' An example host window for CutSimPaletteControl: a form that holds the palette and loads the .cl
' file named on the command line.
Imports System.Windows.Forms
Imports elvaRio

Public Module Palette
    Public Sub Main(args As String())
        Application.EnableVisualStyles()
        Dim form As New Form With {.Text = "CutSim", .Width = 1000, .Height = 600}
        Dim palette As New CutSimPaletteControl With {.Dock = DockStyle.Fill}
        form.Controls.Add(palette)
        If args.Length > 0 Then AddHandler form.Shown, Sub() palette.LoadCl(args(0))
        Application.Run(form)
    End Sub
End Module
