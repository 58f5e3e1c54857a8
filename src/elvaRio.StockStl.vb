' Builds a rectangular stock block for the current job and writes it to disk as an ASCII STL file.
' The single function first picks two opposite corners of an axis-aligned box from shared fields
' of the partial class: the part bounds, an origin, sheet dimensions and a stock record. Which of
' these it uses depends on the surface-cut, sheet-size and automation flags. It then emits twelve
' triangles, two per box face, into a Collection of text lines and streams them to a file named
' from the location and file-name fields. Nothing is written when the stock is already marked as
' defined.
Option Strict Off
Option Explicit On

Imports Autodesk.AutoCAD.EditorInput
Imports elvaRio.mw_Tools
Imports Autodesk.AutoCAD.Runtime
Imports elvaRio.mw_Tools.mwITR
Imports elvaRio.mw_Tools.mw3Dpolyline
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Math
Imports Autodesk.AutoCAD.Geometry
Imports System.Globalization
Imports StringBuilderUC
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.BoundaryRepresentation
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Windows
Partial Public Class elvaRio

	''' <summary>
	''' Returns True when the file was written, or when _StockDefined was already set and nothing
	''' was done. Returns False only after an exception during corner calculation or file writing,
	''' once a critical message box has been shown. pt1 must end up as the low corner and pt2 as the
	''' high corner on every axis, because the facet normals written below are fixed constants that
	''' face outward only in that arrangement.
	''' </summary>
	Private Function CreateStock_STL() As Boolean
		' Holds the STL text lines in output order; a VB Collection appends each item when the key
		' and position arguments are Nothing, and enumerates in insertion order.
		Dim col1 As Collection
		col1 = New Collection
		If Not _StockDefined Then
			Try
				' Point3d is a structure, so any branch that leaves a corner unassigned leaves it
				' at (0,0,0).
				Dim pt1 As Point3d, pt2 As Point3d
				' Surface-cut stock is taken straight from the part bounds, with no origin shift
				' or padding.
				If FromSurfCut Then
					pt1 = New Point3d(_minX, _minY, _minZ)
					pt2 = New Point3d(_maxX, _maxY, _maxZ)
				Else
					' An _XDIM of zero means no sheet size is set, so the box is derived from the
					' part bounds, expressed relative to _ORIGIN when the origin is off (0,0).
					If _XDIM = 0 Then
						If Abs(_ORIGIN.X) > 0 Or Abs(_ORIGIN.Y) > 0 Then
							If _ORIGIN.X > _minX Or _ORIGIN.Y > _minY Then
								' The tolerance is 0.001 scaled by _Units. An origin at the max X
								' and max Y corner puts the whole box in negative X and Y, ending
								' at the origin; for bounds X 10 to 50 and Y 0 to 30 with origin
								' (50,30) this gives pt1 (-40,-30) and, below, pt2 (0,0).
								If _ORIGIN.X > _maxX - 0.001 * _Units And _ORIGIN.Y > _maxY - 0.001 * _Units Then
									pt1 = New Point3d(-(_maxX - _minX), -(_maxY - _minY), _minZ)
								ElseIf _ORIGIN.X > _minX + 0.001 * _Units And _ORIGIN.Y < _maxY - 0.001 * _Units Then
									pt1 = New Point3d(-(_maxX - _minX), 0, _minZ)
								ElseIf _ORIGIN.X < _maxX - 0.001 * _Units And _ORIGIN.Y > _maxY - 0.001 * _Units Then
									pt1 = New Point3d(0, -(_maxY - _minY), _minZ)
								Else
									' Any other origin simply translates the bounds by the origin.
									pt1 = New Point3d(_minX - _ORIGIN.X, _minY - _ORIGIN.Y, _minZ)
								End If
							Else
								pt1 = New Point3d(_minX - _ORIGIN.X, _minY - _ORIGIN.Y, _minZ)
							End If
						Else
							pt1 = New Point3d(_minX, _minY, _minZ)
						End If
						' A negative min X rebuilds pt1 from the raw bounds, replacing any
						' origin-relative Y computed above, and pushes X one unit further out;
						' with _Units 1, _minX -5 and _minY 2 the low corner becomes (-6, 2). The
						' next line does the same for Y but keeps the X just set.
						If _minX < 0 Then pt1 = New Point3d(_minX - 1 * _Units, _minY, _minZ)
						If _minY < 0 Then pt1 = New Point3d(pt1.X, _minY - 1 * _Units, _minZ)
						' The high corner repeats the origin tests used for pt1, so each case
						' pairs with the low corner chosen above.
						If Abs(_ORIGIN.X) > 0 Or Abs(_ORIGIN.Y) > 0 Then
							If _ORIGIN.X > _minX Or _ORIGIN.Y > _minY Then
								If _ORIGIN.X > _maxX - 0.001 * _Units And _ORIGIN.Y > _maxY - 0.001 * _Units Then
									pt2 = New Point3d(0, 0, _maxZ)
								ElseIf _ORIGIN.X > _minX + 0.001 * _Units And _ORIGIN.Y < _maxY - 0.001 * _Units Then
									pt2 = New Point3d(0, _maxY - _minY, _maxZ)
								ElseIf _ORIGIN.X < _maxX - 0.001 * _Units And _ORIGIN.Y > _maxY - 0.001 * _Units Then
									pt2 = New Point3d(_maxX - _minX, 0, _maxZ)
								Else
									pt2 = New Point3d(_maxX - _ORIGIN.X, _maxY - _ORIGIN.Y, _maxZ)
								End If
							Else
								pt2 = New Point3d(_maxX - _ORIGIN.X, _maxY - _ORIGIN.Y, _maxZ)
							End If
						Else
							pt2 = New Point3d(_maxX, _maxY, _maxZ)
						End If
						' Mirror of the padding above: negative max values move the high corner
						' one unit toward positive, with X rebuilt from the raw bounds.
						If _maxX < 0 Then pt2 = New Point3d(_maxX + 1 * _Units, _maxY, _maxZ)
						If _maxY < 0 Then pt2 = New Point3d(pt2.X, _maxY + 1 * _Units, _maxZ)
					Else
						' In automation the low corner depends on which sheet corner is the
						' origin: the sheet is shifted by _XDIM and/or _YDIM so the chosen corner
						' sits at (0,0). An unmatched _SheetOriginCorner keeps (0,0,0).
						If _InAutomation Then
							pt1 = New Point3d(0, 0, 0)
							Select Case _SheetOriginCorner
								Case 1 'SW corner
									pt1 = New Point3d(0, 0, 0)
								Case 2 'NW corner
									pt1 = New Point3d(0, -_YDIM, 0)
								Case 3 'NE corner
									pt1 = New Point3d(-_XDIM, -_YDIM, 0)
								Case 4 'SE corner
									pt1 = New Point3d(-_XDIM, 0, 0)
							End Select
						Else
							' Interactively the stock record's origin is the top of the block, so
							' the low corner drops by Thickness.
							pt1 = New Point3d(_Stock.origin.X, _Stock.origin.Y, _Stock.origin.Z - _Stock.Thickness)
						End If
						' The high corner uses _Stock.Length and Width rather than _XDIM and
						' _YDIM, and its Z sits Thickness above pt1.Z, which is 0 in every
						' automation case. For the NE corner pt1 is (-_XDIM,-_YDIM,0) and pt2 is
						' (0,0,Thickness).
						If _InAutomation Then
							pt2 = New Point3d(_Stock.Length, _Stock.Width, _Stock.Thickness)
							Select Case _SheetOriginCorner
								Case 1 'SW corner
									pt2 = New Point3d(_Stock.Length, _Stock.Width, pt1.Z + _Stock.Thickness)
								Case 2 'NW corner
									pt2 = New Point3d(_Stock.Length, 0, pt1.Z + _Stock.Thickness)
								Case 3 'NE corner
									pt2 = New Point3d(0, 0, pt1.Z + _Stock.Thickness)
								Case 4 'SE corner
									pt2 = New Point3d(0, _Stock.Width, pt1.Z + _Stock.Thickness)
							End Select
						Else
							' The top of the block sits at the stock origin's Z.
							pt2 = New Point3d(_Stock.origin.X + _Stock.Length, _Stock.origin.Y + _Stock.Width, _Stock.origin.Z)
						End If
					End If
				End If
				' Outside automation the top face is forced to Z = 0. If the block would then be
				' thinner than 0.01, its bottom is set to -0.1 so the solid still has volume, and
				' the user is warned; for example a pt1.Z of -0.005 becomes -0.1. The function
				' still continues and returns True.
				If Not _InAutomation Then
					pt2 = New Point3d(pt2.X, pt2.Y, 0)
					If Abs(pt1.Z - pt2.Z) < 0.01 Then
						pt1 = New Point3d(pt1.X, pt1.Y, -0.1)
						MsgBox("Error: the depth of cut is too small. Please increase the depth of cut for the current cutting cycle so that a valid stock can be created.")
					End If
				End If
				' Each facet has a constant normal and an outer loop of three vertices, and each
				' box face is split into two triangles along a diagonal. Coordinates use the
				' invariant E format, so 12.5 is written 1.250000E+001 regardless of the machine's
				' locale.
				col1.Add("solid AutoCAD", Nothing, Nothing, Nothing)
				' Bottom face at pt1.Z, normal -Z.
				col1.Add("   facet normal 0.0000000e+000 0.0000000e+000 -1.0000000e+000", Nothing, Nothing, Nothing)
				col1.Add("      outer loop", Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("      endloop", Nothing, Nothing, Nothing)
				col1.Add("   endfacet", Nothing, Nothing, Nothing)
				col1.Add("   facet normal 0.0000000e+000 0.0000000e+000 -1.0000000e+000", Nothing, Nothing, Nothing)
				col1.Add("      outer loop", Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("      endloop", Nothing, Nothing, Nothing)
				col1.Add("   endfacet", Nothing, Nothing, Nothing)
				' Top face at pt2.Z, normal +Z.
				col1.Add("   facet normal 0.0000000e+000 0.0000000e+000 1.0000000e+000", Nothing, Nothing, Nothing)
				col1.Add("      outer loop", Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("      endloop", Nothing, Nothing, Nothing)
				col1.Add("   endfacet", Nothing, Nothing, Nothing)
				col1.Add("   facet normal 0.0000000e+000 0.0000000e+000 1.0000000e+000", Nothing, Nothing, Nothing)
				col1.Add("      outer loop", Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("      endloop", Nothing, Nothing, Nothing)
				col1.Add("   endfacet", Nothing, Nothing, Nothing)
				' Front face at pt1.Y, normal -Y.
				col1.Add("   facet normal 0.0000000e+000 -1.0000000e+000 0.0000000e+000", Nothing, Nothing, Nothing)
				col1.Add("      outer loop", Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("      endloop", Nothing, Nothing, Nothing)
				col1.Add("   endfacet", Nothing, Nothing, Nothing)
				col1.Add("   facet normal 0.0000000e+000 -1.0000000e+000 0.0000000e+000", Nothing, Nothing, Nothing)
				col1.Add("      outer loop", Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("      endloop", Nothing, Nothing, Nothing)
				col1.Add("   endfacet", Nothing, Nothing, Nothing)
				' Left face at pt1.X, normal -X.
				col1.Add("   facet normal -1.0000000e+000 -0.0000000e+000 -0.0000000e+000", Nothing, Nothing, Nothing)
				col1.Add("      outer loop", Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("      endloop", Nothing, Nothing, Nothing)
				col1.Add("   endfacet", Nothing, Nothing, Nothing)
				col1.Add("   facet normal -1.0000000e+000 -0.0000000e+000 -0.0000000e+000", Nothing, Nothing, Nothing)
				col1.Add("      outer loop", Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("      endloop", Nothing, Nothing, Nothing)
				col1.Add("   endfacet", Nothing, Nothing, Nothing)
				' Back face at pt2.Y, normal +Y.
				col1.Add("   facet normal 0.0000000e+000 1.0000000e+000 0.0000000e+000", Nothing, Nothing, Nothing)
				col1.Add("      outer loop", Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("      endloop", Nothing, Nothing, Nothing)
				col1.Add("   endfacet", Nothing, Nothing, Nothing)
				col1.Add("   facet normal 0.0000000e+000 1.0000000e+000 0.0000000e+000", Nothing, Nothing, Nothing)
				col1.Add("      outer loop", Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt1.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("      endloop", Nothing, Nothing, Nothing)
				col1.Add("   endfacet", Nothing, Nothing, Nothing)
				' Right face at pt2.X, normal +X.
				col1.Add("   facet normal 1.0000000e+000 0.0000000e+000 0.0000000e+000", Nothing, Nothing, Nothing)
				col1.Add("      outer loop", Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("      endloop", Nothing, Nothing, Nothing)
				col1.Add("   endfacet", Nothing, Nothing, Nothing)
				col1.Add("   facet normal 1.0000000e+000 0.0000000e+000 0.0000000e+000", Nothing, Nothing, Nothing)
				col1.Add("      outer loop", Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt1.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("         vertex " & pt2.X.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Y.ToString("E", CultureInfo.InvariantCulture) & " " & pt2.Z.ToString("E", CultureInfo.InvariantCulture), Nothing, Nothing, Nothing)
				col1.Add("      endloop", Nothing, Nothing, Nothing)
				col1.Add("   endfacet", Nothing, Nothing, Nothing)
				' The closing line repeats the solid name given in the header.
				col1.Add("endsolid AutoCAD", Nothing, Nothing, Nothing)
				' Slashes are changed to backslashes in the shared _FileLoc field itself, so the
				' change persists for later users of that field. _FileLoc is joined to _FileName
				' with no separator added, so it must already end with one.
				_FileLoc = _FileLoc.Replace("/", "\")
				Dim stockSuffix As String = ""
				' Surface-cut stock gets a _sk suffix so it does not overwrite the regular stock
				' file; for _FileLoc out/ and _FileName part the file becomes out\part_sk.stl.
				If FromSurfCut Then stockSuffix = "_sk"
				' A StreamWriter given only a path overwrites any existing file and writes UTF-8.
				' Using closes it even if a write throws, and that exception then reaches the
				' Catch below.
				Using objwriter As New System.IO.StreamWriter(_FileLoc & _FileName & stockSuffix & ".stl")
					For Each row In col1
						objwriter.WriteLine(row)
					Next
				End Using
			Catch ex As System.Exception
				' Any failure above, from corner calculation to writing, gets this same generic
				' message; the exception's own text is not shown.
				MsgBox("elvaRio:Create_MW_CLData - Error in creating Stock STL file.", MsgBoxStyle.Critical)
				Return False
			End Try
		End If
		' Reached both after a successful write and when the stock was already defined.
		Return True
	End Function

End Class
