' Reads cut-block tool records from a flat array of AutoCAD TypedValues laid out like a Lisp list,
' and appends one CutBlkData per record to the class collection _CutBlkDataCol.
' GetZALRELIOCutBlocksData walks the array with the shared ByRef index inx, and each field read
' advances it by one. The number and order of elements consumed per record is therefore what keeps
' later records aligned. A record opened by ListBegin yields a tool number, sizes, name, radius
' compensation, sim block name, a tool type with its parameter value or string, and an optional
' list of aggregate tool numbers. Every record then ends with three Point3d values (normal, start,
' end). Each field read sits in its own Try, so a bad value shows a message box and parsing moves
' on to the next slot.
Imports Autodesk.AutoCAD.Geometry
Imports LispDataType = Autodesk.AutoCAD.Runtime.LispDataType

Partial Public Class elvaRio
	''' <summary>
	''' The method returns with inx left at the last position it reached, so the caller continues
	''' from there. Locals declared outside the loop keep their values across records. Only cut
	''' depth, taper angle, corner-radius type, flute length, shoulder length and corner radius are
	''' reset after each record, so any other field whose element has an unexpected type keeps the
	''' previous record's value.
	''' </summary>
	Private Sub GetZALRELIOCutBlocksData(ByRef NetArgs As Array, ByRef inx As Int32)
		Dim ToolNumber As String = ""
		Dim ToolDiameter As Double
		Dim ToolTipAngle As Double
		Dim ToolCornerRadius As Double
		Dim ToolLength As Double
		Dim ToolName As String = ""
		Dim ToolRadiusComp As Integer
		Dim ToolSimBlockName As String = ""
		' Nothing means no aggregate list; a fresh list is created only when the record carries
		' one.
		Dim ToolAggregateToolNumbers As List(Of String) = Nothing
		Dim abtoolnum As String
		Dim normal As Point3d
		Dim strpt As Point3d
		Dim endpt As Point3d
		Dim CutBlkDatarw As CutBlkData

		Dim ZALRELIOToolType As Integer
		Dim ZALRELIOToolTaperAngle As Double
		Dim ZALRELIOToolCornerRadiusType As Double
		Dim ZALRELIOToolFluteLength As Double
		Dim ZALRELIOToolShoulderLength As Double
		' Filled only on the Nil tool-type path, from the corner-radius slot, and reset to zero
		' after each record is stored.
		Dim ZALRELIOCutDepth As Single = 0.0

		Dim typecode As Int16

		Dim strloc As String = ""

		Dim cbtdat As Autodesk.AutoCAD.DatabaseServices.TypedValue
		' Counts records built, starting at -1 so the first one is 0; it is only shown in the
		' general error message.
		Dim cbskip As Int32 = -1

		Try
			' Steps past the incoming position before the loop, whose own increment then makes the
			' first element read sit two past the caller's inx.
			inx += 1
			' Loops while at least one more element remains after the current one. With 20
			' elements UBound is 19, so the body starts only while inx is 18 or less, and its
			' first read is at most index 19.
			While inx < UBound(NetArgs)
				'cut blocks started...
				'cut block, tool and maybe sim block...
				strloc = "Before"
				' strloc records whether a failure came before or after reading the record's first
				' element, for the general trap message.
				inx += 1
				cbtdat = NetArgs.GetValue(inx)
				typecode = cbtdat.TypeCode
				strloc = "After"
				' Only a ListBegin starts a full tool record. Any other element goes straight to
				' the wrapup, which still reads three points and adds a record built from the tool
				' values left over from the previous one.
				If typecode = LispDataType.ListBegin Then	'(
					'----------------------------------------------------------------------
					'----------------------------------------------------------------------
					'ToolNumber
					Try
						inx += 1
						cbtdat = NetArgs.GetValue(inx)
						typecode = cbtdat.TypeCode
						' The tool number may be wrapped in its own sub-list; stepping one further
						' reads the string inside it.
						If typecode = LispDataType.ListBegin Then	'(
							inx += 1
							cbtdat = NetArgs.GetValue(inx)
							typecode = cbtdat.TypeCode
						End If
						If typecode = LispDataType.Text Then	'STR - Tool Number
							ToolNumber = cbtdat.Value
						End If
					Catch ex As Exception
						MsgBox("Cutsim Error:, ToolNumber data." & vbCrLf & ex.Message & vbCrLf & inx)
					End Try
					'----------------------------------------------------------------------
					'----------------------------------------------------------------------
					'ToolDiameter - Optional for sim block
					Try
						inx += 1
						cbtdat = NetArgs.GetValue(inx)
						typecode = cbtdat.TypeCode
						' Int16 is accepted alongside Double so a whole-number entry also fills
						' the field; a nil or other type leaves the previous value in place.
						If typecode = LispDataType.Double Or typecode = LispDataType.Int16 Then	'NULL - OR real
							ToolDiameter = cbtdat.Value
						End If
					Catch ex As Exception
						MsgBox("Cutsim Error:, ToolDiameter data." & vbCrLf & ex.Message & vbCrLf & inx)
					End Try
					'----------------------------------------------------------------------
					'----------------------------------------------------------------------
					'ToolTipAngle - Optional for sim block
					Try
						inx += 1
						cbtdat = NetArgs.GetValue(inx)
						typecode = cbtdat.TypeCode
						If typecode = LispDataType.Double Or typecode = LispDataType.Int16 Then	'NULL - OR real
							' Negative angles are made positive and anything above 180 is treated
							' as absent: -118 gives 118, 270 gives 0. A non-numeric slot also
							' gives 0, unlike diameter and length, which keep their previous
							' value.
							ToolTipAngle = Math.Abs(cbtdat.Value)
							If ToolTipAngle > 180 Then
								ToolTipAngle = 0
							End If
						Else
							ToolTipAngle = 0
						End If
					Catch ex As Exception
						MsgBox("Cutsim Error:, ToolTipAngle data." & vbCrLf & ex.Message & vbCrLf & inx)
					End Try
					'----------------------------------------------------------------------
					'----------------------------------------------------------------------
					'ToolCornerRadius - Optional - for sim block - Cylindrical and Torroidal
					Try
						inx += 1
						cbtdat = NetArgs.GetValue(inx)
						typecode = cbtdat.TypeCode
						If typecode = LispDataType.Double Or typecode = LispDataType.Int16 Then	'NULL - OR real
							ToolCornerRadius = cbtdat.Value
						End If
					Catch ex As Exception
						MsgBox("Cutsim Error:, ToolCornerRadius data." & vbCrLf & ex.Message & vbCrLf & inx)
					End Try
					'----------------------------------------------------------------------
					'ToolLength - Optional for simblock
					Try
						inx += 1
						cbtdat = NetArgs.GetValue(inx)
						typecode = cbtdat.TypeCode
						If typecode = LispDataType.Double Or typecode = LispDataType.Int16 Then	'NULL
							ToolLength = cbtdat.Value
						End If
					Catch ex As Exception
						MsgBox("Cutsim Error:, ToolLength data." & vbCrLf & ex.Message & vbCrLf & inx)
					End Try
					'----------------------------------------------------------------------
					'----------------------------------------------------------------------
					'ToolName - OPTONAL for simb block, but required for getting to TooMaterial and 
					Try
						inx += 1
						cbtdat = NetArgs.GetValue(inx)
						typecode = cbtdat.TypeCode
						If typecode = LispDataType.Text Then	'STR
							ToolName = cbtdat.Value
						End If
					Catch ex As Exception
						MsgBox("Cutsim Error:, ToolName data." & vbCrLf & ex.Message & vbCrLf & inx)
					End Try
					'----------------------------------------------------------------------
					'----------------------------------------------------------------------
					'ToolRadiusComp - OPTONAL - 41= cutter left of path, 42=cutter right of path
					Try
						inx += 1
						cbtdat = NetArgs.GetValue(inx)
						typecode = cbtdat.TypeCode
						' Only Int16 is accepted here; a Double slot leaves the previous value.
						If typecode = LispDataType.Int16 Then
							ToolRadiusComp = cbtdat.Value
						End If
					Catch ex As Exception
						MsgBox("Cutsim Error:, ToolRadiusComp data." & vbCrLf & ex.Message & vbCrLf & inx)
					End Try
					'----------------------------------------------------------------------
					'ToolSimBlockName - SIM Only
					Try
						inx += 1
						cbtdat = NetArgs.GetValue(inx)
						typecode = cbtdat.TypeCode
						If typecode = LispDataType.Text Then	'STR
							ToolSimBlockName = cbtdat.Value
						End If
					Catch ex As Exception
						MsgBox("Cutsim Error:, ToolSimBlockName data." & vbCrLf & ex.Message & vbCrLf & inx)
					End Try
					'----------------------------------------------------------------------
					'----------------------------------------------------------------------
					'ToolType - OPTONAL for simb block
					Try
						inx += 1
						cbtdat = NetArgs.GetValue(inx)
						typecode = cbtdat.TypeCode
						' Nil means no type data: type 0 and taper 0. The corner-radius slot is
						' then reinterpreted as a cut depth, so a corner radius of 0.25 becomes
						' CutDepth 0.25 and the corner radius is cleared.
						If typecode = LispDataType.Nil Then '(null)
							'this block is an angular tool refrence
							ZALRELIOToolType = 0 '21 = Angular
							ZALRELIOToolTaperAngle = 0 ' Included angle
							If ToolCornerRadius > 0 Then ZALRELIOCutDepth = ToolCornerRadius : ToolCornerRadius = 0 'take out cutdepth from cornerradius Now it's put into rcimampipecut depth
							' Steps over the element that would carry the taper parameter, so both
							' branches consume the same two slots.
							inx += 1
						Else
							If typecode = LispDataType.Int16 Then	'(
								'this block is a system (PS_RP, PS_RP1, or aggregate helical drill typecode 5003)
								ZALRELIOToolType = cbtdat.Value
							ElseIf typecode = LispDataType.Text Then
								' An empty string is taken as type 21. A non-empty string is
								' converted to the integer type, and a non-numeric one throws into
								' the handler at the end of this block.
								If cbtdat.Value = "" Then
									'this block is a cylindrical tool (PS_CL, Plunge (mop) tool (typecode 5 T-24, PhantomTool [did not have a type in the crush zones definition typecode 5/1000/1002]))
									ZALRELIOToolType = 21	' cylindrical type
								Else
									' this block is a torroidal type tool (PS_RO typecode 1000)
									ZALRELIOToolType = cbtdat.Value
								End If
							End If
							' The element after the type holds either a numeric taper angle or a
							' parameter string, which is parsed per type below.
							inx += 1
							cbtdat = NetArgs.GetValue(inx)
							typecode = cbtdat.TypeCode
							If typecode = LispDataType.Double Or typecode = LispDataType.Int16 Then	'REAL
								ZALRELIOToolTaperAngle = Math.Abs(cbtdat.Value)
								' The absolute value is used, and anything above 90 counts as no
								' taper: -30 gives 30 and 120 gives 0.
								If ZALRELIOToolTaperAngle > 90 Then ZALRELIOToolTaperAngle = 0
							ElseIf typecode = LispDataType.Text Then	'STR
								Dim tmp As String = cbtdat.Value
								If Not IsNothing(tmp) AndAlso Not tmp = "" Then
									Dim tmparr() As String
									'rcims tool string varies by underscores for tooltype 24 and 22,23,26,31 but only tooltype 24 uses dashes
									If tmp.Contains("_") Then
										' Underscore form: the first piece loses its first
										' character before conversion, so "A30_0.25_1.5" gives
										' taper 30, corner-radius type 0.25 and flute length 1.5.
										' Splitting on a character that is present always yields
										' at least two pieces, so the first two are always parsed.
										' An empty piece throws and lands in the ToolType handler
										' below.
										tmparr = tmp.Split("_")
										If tmparr.Length > 1 Then
											ZALRELIOToolTaperAngle = Convert.ToDouble(tmparr(0).Remove(0, 1))
											ZALRELIOToolCornerRadiusType = Convert.ToDouble(tmparr(1))
										End If
										If tmparr.Length > 2 Then
											ZALRELIOToolFluteLength = Convert.ToDouble(tmparr(2))
											If tmparr.Length > 3 Then ZALRELIOToolShoulderLength = tmparr(3)
											If tmparr.Length > 4 Then ToolCornerRadius = Convert.ToDouble(tmparr(4))
										Else
											' With only two pieces, flute, shoulder and corner
											' radius are zeroed rather than left at earlier
											' values.
											ZALRELIOToolFluteLength = 0.0
											ZALRELIOToolShoulderLength = 0.0
											ToolCornerRadius = 0.0
										End If
									Else
										' Dash form: pieces are positional and their meaning
										' depends on the tool type read above. An empty piece
										' takes a fixed default, and a missing trailing piece
										' leaves its field untouched. Types not listed below leave
										' every field as it was.
										tmparr = tmp.Split("-")
										Try
											If ZALRELIOToolType = 24 Then
												'PS_RO
												Try
													' Type 24 order is taper, corner-radius type, flute
													' length, shoulder length, corner radius. For
													' example, "30--1.5" gives taper 30, the default
													' corner-radius type 0.5 and flute length 1.5.
													If tmparr.Length >= 1 Then
														If tmparr(0) = "" Then
															ZALRELIOToolTaperAngle = 45.0
														Else
															ZALRELIOToolTaperAngle = Convert.ToDouble(tmparr(0))
														End If
													End If
													If tmparr.Length >= 2 Then
														If tmparr(1) = "" Then
															ZALRELIOToolCornerRadiusType = 0.5
														Else
															ZALRELIOToolCornerRadiusType = Convert.ToDouble(tmparr(1))
														End If
													End If
													If tmparr.Length >= 3 Then
														If tmparr(2) = "" Then
															ZALRELIOToolFluteLength = 1.0
														Else
															ZALRELIOToolFluteLength = Convert.ToDouble(tmparr(2))
														End If
													End If
													If tmparr.Length >= 4 Then
														If tmparr(3) = "" Then
															ZALRELIOToolShoulderLength = 0
														Else
															ZALRELIOToolShoulderLength = tmparr(3)
														End If
													End If
													If tmparr.Length >= 5 Then
														If tmparr(4) = "" Then
															ToolCornerRadius = 0.0
														Else
															ToolCornerRadius = Convert.ToDouble(tmparr(4))
														End If
													End If
												Catch ex As Exception
													MsgBox("Cutsim Error:, ToolType data." & vbCrLf & ex.Message & vbCrLf & inx)
												End Try

											ElseIf ZALRELIOToolType = 21 Or ZALRELIOToolType = 22 Then
												' Types 21 and 22 carry no taper: corner-radius
												' type, then flute length.
												Try
													If tmparr.Length >= 1 Then
														If tmparr(0) = "" Then
															ZALRELIOToolCornerRadiusType = 2.0
														Else
															ZALRELIOToolCornerRadiusType = Convert.ToDouble(tmparr(0))
														End If
													End If
													If tmparr.Length >= 2 Then
														If tmparr(1) = "" Then
															ZALRELIOToolFluteLength = 4.0
														Else
															ZALRELIOToolFluteLength = Convert.ToDouble(tmparr(1))
														End If
													End If
												Catch ex As Exception
													MsgBox("Cutsim Error:, ToolType data." & vbCrLf & ex.Message & vbCrLf & inx)
												End Try

											ElseIf ZALRELIOToolType = 23 Then
												' Type 23 order is taper, corner-radius type, flute
												' length, with the same taper and corner defaults as
												' type 24 but a longer default flute.
												Try
													If tmparr.Length >= 1 Then
														If tmparr(0) = "" Then
															ZALRELIOToolTaperAngle = 45.0
														Else
															ZALRELIOToolTaperAngle = Convert.ToDouble(tmparr(0))
														End If
													End If
													If tmparr.Length >= 2 Then
														If tmparr(1) = "" Then
															ZALRELIOToolCornerRadiusType = 0.5
														Else
															ZALRELIOToolCornerRadiusType = Convert.ToDouble(tmparr(1))
														End If
													End If
													If tmparr.Length >= 3 Then
														If tmparr(2) = "" Then
															ZALRELIOToolFluteLength = 4.0
														Else
															ZALRELIOToolFluteLength = Convert.ToDouble(tmparr(2))
														End If
													End If
												Catch ex As Exception
													MsgBox("Cutsim Error:, ToolType data." & vbCrLf & ex.Message & vbCrLf & inx)
												End Try

											ElseIf ZALRELIOToolType = 25 Then
												'PS_ON
												Try
													' Type 25 puts the taper last: corner-radius type,
													' flute length, taper.
													If tmparr.Length >= 1 Then
														If tmparr(0) = "" Then
															ZALRELIOToolCornerRadiusType = 45.0
														Else
															ZALRELIOToolCornerRadiusType = Convert.ToDouble(tmparr(0))
														End If
													End If
													If tmparr.Length >= 2 Then
														If tmparr(1) = "" Then
															ZALRELIOToolFluteLength = 2.0
														Else
															ZALRELIOToolFluteLength = Convert.ToDouble(tmparr(1))
														End If
													End If
													If tmparr.Length >= 3 Then
														If tmparr(2) = "" Then
															ZALRELIOToolTaperAngle = 4.0
														Else
															ZALRELIOToolTaperAngle = Convert.ToDouble(tmparr(2))
														End If
													End If
												Catch ex As Exception
													MsgBox("Cutsim Error:, ToolType data." & vbCrLf & ex.Message & vbCrLf & inx)
												End Try

											ElseIf ZALRELIOToolType = 26 Then
												Try
													' Type 26 order is corner-radius type, flute length,
													' corner radius, shoulder length.
													If tmparr.Length >= 1 Then
														If tmparr(0) = "" Then
															ZALRELIOToolCornerRadiusType = 2.0
														Else
															ZALRELIOToolCornerRadiusType = Convert.ToDouble(tmparr(0))
														End If
													End If
													If tmparr.Length >= 2 Then
														If tmparr(1) = "" Then
															ZALRELIOToolFluteLength = 4.0
														Else
															ZALRELIOToolFluteLength = Convert.ToDouble(tmparr(1))
														End If
													End If
													If tmparr.Length >= 3 Then
														If tmparr(2) = "" Then
															ToolCornerRadius = 0.0
														Else
															ToolCornerRadius = tmparr(2)
														End If
													End If
													If tmparr.Length >= 4 Then
														If tmparr(3) = "" Then
															ZALRELIOToolShoulderLength = 0
														Else
															ZALRELIOToolShoulderLength = Convert.ToDouble(tmparr(3))
														End If
													End If
												Catch ex As Exception
													MsgBox("Cutsim Error:, ToolType data." & vbCrLf & ex.Message & vbCrLf & inx)
												End Try

											ElseIf ZALRELIOToolType = 27 Then
												Try
													' Type 27 order is corner-radius type, flute length,
													' corner radius, taper, shoulder length.
													If tmparr.Length >= 1 Then
														If tmparr(0) = "" Then
															ZALRELIOToolCornerRadiusType = 4.0
														Else
															ZALRELIOToolCornerRadiusType = Convert.ToDouble(tmparr(0))
														End If
													End If
													If tmparr.Length >= 2 Then
														If tmparr(1) = "" Then
															ZALRELIOToolFluteLength = 2.0
														Else
															ZALRELIOToolFluteLength = Convert.ToDouble(tmparr(1))
														End If
													End If
													If tmparr.Length >= 3 Then
														If tmparr(2) = "" Then
															ToolCornerRadius = 0.0
														Else
															ToolCornerRadius = Convert.ToDouble(tmparr(2))
														End If
													End If
													If tmparr.Length >= 4 Then
														If tmparr(3) = "" Then
															ZALRELIOToolTaperAngle = 45.0
														Else
															ZALRELIOToolTaperAngle = tmparr(3)
														End If
													End If
													If tmparr.Length >= 5 Then
														If tmparr(4) = "" Then
															ZALRELIOToolShoulderLength = 0
														Else
															ZALRELIOToolShoulderLength = Convert.ToDouble(tmparr(4))
														End If
													End If
												Catch ex As Exception
													MsgBox("Cutsim Error:, ToolType data." & vbCrLf & ex.Message & vbCrLf & inx)
												End Try

											ElseIf ZALRELIOToolType = 28 Then
												Try
													' Type 28 also overrides the tool diameter read
													' earlier. Its order is corner-radius type, flute
													' length, diameter, taper, corner radius, shoulder
													' length.
													If tmparr.Length >= 1 Then
														If tmparr(0) = "" Then
															ZALRELIOToolCornerRadiusType = 45.0
														Else
															ZALRELIOToolCornerRadiusType = Convert.ToDouble(tmparr(0))
														End If
													End If
													If tmparr.Length >= 2 Then
														If tmparr(1) = "" Then
															ZALRELIOToolFluteLength = 0.5
														Else
															ZALRELIOToolFluteLength = Convert.ToDouble(tmparr(1))
														End If
													End If
													If tmparr.Length >= 3 Then
														If tmparr(2) = "" Then
															ToolDiameter = 4.0
														Else
															ToolDiameter = Convert.ToDouble(tmparr(2))
														End If
													End If
													If tmparr.Length >= 4 Then
														If tmparr(3) = "" Then
															ZALRELIOToolTaperAngle = 0.0
														Else
															ZALRELIOToolTaperAngle = tmparr(3)
														End If
													End If
													If tmparr.Length >= 5 Then
														If tmparr(4) = "" Then
															ToolCornerRadius = 0.0
														Else
															ToolCornerRadius = Convert.ToDouble(tmparr(4))
														End If
													End If
													If tmparr.Length >= 6 Then
														If tmparr(5) = "" Then
															ZALRELIOToolShoulderLength = 0
														Else
															ZALRELIOToolShoulderLength = Convert.ToDouble(tmparr(5))
														End If
													End If
												Catch ex As Exception
													MsgBox("Cutsim Error:, ToolType data." & vbCrLf & ex.Message & vbCrLf & inx)
												End Try

											ElseIf ZALRELIOToolType = 31 Then
												Try
													' Type 31 order is corner-radius type, flute length,
													' diameter, taper, with a default taper of 118.
													If tmparr.Length >= 1 Then
														If tmparr(0) = "" Then
															ZALRELIOToolCornerRadiusType = 2.0
														Else
															ZALRELIOToolCornerRadiusType = Convert.ToDouble(tmparr(0))
														End If
													End If
													If tmparr.Length >= 2 Then
														If tmparr(1) = "" Then
															ZALRELIOToolFluteLength = 4.0
														Else
															ZALRELIOToolFluteLength = Convert.ToDouble(tmparr(1))
														End If
													End If
													If tmparr.Length >= 3 Then
														If tmparr(2) = "" Then
															ToolDiameter = 0.5
														Else
															ToolDiameter = Convert.ToDouble(tmparr(2))
														End If
													End If
													If tmparr.Length >= 4 Then
														If tmparr(3) = "" Then
															ZALRELIOToolTaperAngle = 118
														Else
															ZALRELIOToolTaperAngle = tmparr(3)
														End If
													End If
												Catch ex As Exception
													MsgBox("Cutsim Error:, ToolType data." & vbCrLf & ex.Message & vbCrLf & inx)
												End Try

											End If
										Catch ex As Exception

										End Try
									End If
								Else
									' A Nothing or empty parameter string clears only the taper
									' and the corner-radius type.
									ZALRELIOToolTaperAngle = 0.0
									ZALRELIOToolCornerRadiusType = 0.0
								End If
							End If
						End If
					Catch ex As Exception
						' Any throw inside the tool-type block lands here after inx has already
						' moved, so later fields are still read from their own slots. The
						' exception is a throw before the step onto the parameter element, which
						' leaves the aggregate read one slot behind.
						MsgBox("Cutsim Error:, ToolType data." & vbCrLf & ex.Message & vbCrLf & inx)
					End Try
					'----------------------------------------------------------------------
					'----------------------------------------------------------------------
					'?AggregateToolType - OPTONAL for simb block
					Try
						inx += 1
						cbtdat = NetArgs.GetValue(inx)
						typecode = cbtdat.TypeCode
						' Nil means no aggregate tools. The two elements after it are stepped over
						' without reading, so the wrapup's increment lands on the normal.
						If typecode = LispDataType.Nil Then '(null)
							'this block is an angular tool refrence
							ToolAggregateToolNumbers = Nothing
							inx += 2
						ElseIf typecode = LispDataType.ListBegin Then '(
							inx += 1
							cbtdat = NetArgs.GetValue(inx)
							typecode = cbtdat.TypeCode
							ToolAggregateToolNumbers = New List(Of String)
							' Collects every text item up to the matching ListEnd and skips
							' non-text items inside. An element of any type other than Nil or
							' ListBegin leaves inx unmoved here.
							While typecode <> LispDataType.ListEnd		'  ')'###
								If typecode = LispDataType.Text Then		'STRING 
									abtoolnum = cbtdat.Value
									ToolAggregateToolNumbers.Add(abtoolnum)
								End If
								inx += 1
								cbtdat = NetArgs.GetValue(inx)
								typecode = cbtdat.TypeCode
							End While
							' Steps over the two elements after the list's end, matching the Nil
							' case, so the wrapup's increment again lands on the normal.
							inx += 2
						End If
					Catch ex As Exception
						MsgBox("Cutsim Error:, ToolAggregateNumber data." & vbCrLf & ex.Message & vbCrLf & inx)
					End Try
				End If
				'----------------------------------------------------------------------
				'----------------------------------------------------------------------
				'Wrapup section - always there:
				'normal, strtp, endpt, 3 data points:
				Try
					inx += 1
					' Each point read is guarded against the array length, and a slot that is not
					' a Point3d leaves the previous record's point in place.
					If inx < NetArgs.Length Then
						cbtdat = NetArgs.GetValue(inx)
						typecode = cbtdat.TypeCode
						If typecode = LispDataType.Point3d Then	'Point3d
							normal = CType(cbtdat.Value, Autodesk.AutoCAD.Geometry.Point3d)
						End If
					End If

					If inx < NetArgs.Length Then
						inx += 1
						cbtdat = NetArgs.GetValue(inx)
						typecode = cbtdat.TypeCode
						If typecode = LispDataType.Point3d Then	'Point3d
							strpt = CType(cbtdat.Value, Autodesk.AutoCAD.Geometry.Point3d)
						End If
					End If

					If inx < NetArgs.Length Then
						inx += 1
						cbtdat = NetArgs.GetValue(inx)
						typecode = cbtdat.TypeCode
						If typecode = LispDataType.Point3d Then	'Point3d
							endpt = CType(cbtdat.Value, Autodesk.AutoCAD.Geometry.Point3d)
						End If
					End If

					'----------------------------------------------------------------
					'   create the tool and sim datacols for this tool
					'----------------------------------------------------------------
					CutBlkDatarw = New CutBlkData

					cbskip += 1
					' ToolCornerRadius here is the value after any move to cut depth on the Nil
					' path, or after an override from the parameter string.
					With CutBlkDatarw
						.ToolNumber = ToolNumber
						.ToolDiameter = ToolDiameter
						.ToolTipAngle = ToolTipAngle
						.ToolCornerRadius = ToolCornerRadius
						.ToolLength = ToolLength
						.ToolName = ToolName
						.ToolRadiusComp = ToolRadiusComp
						.ToolSimBlockName = ToolSimBlockName
						.ToolAggregateToolNumbers = ToolAggregateToolNumbers
						.normal = normal
						.strpt = strpt
						.endpt = endpt
						'Adding ZALRELIO Specific datums to cut block data
						.ToolType = ZALRELIOToolType
						.ToolTaperAngle = ZALRELIOToolTaperAngle
						.ToolCornerRadius = ToolCornerRadius
						.ToolCornerRadiusType = ZALRELIOToolCornerRadiusType
						.ToolFluteLength = ZALRELIOToolFluteLength
						.ToolShoulderLength = ZALRELIOToolShoulderLength
						.CutDepth = ZALRELIOCutDepth
					End With

					'begin to build and populate the datacol row with the cutblks data:
					_CutBlkDataCol.Add(CutBlkDatarw)
					' Only these ZALRELIO values and the corner radius are reset, so they never
					' carry into the next record. The other tool fields change only when their
					' next slot has an accepted type.
					ZALRELIOCutDepth = 0.0
					ZALRELIOToolTaperAngle = 0.0
					ZALRELIOToolCornerRadiusType = 0.0
					ZALRELIOToolFluteLength = 0.0
					ZALRELIOToolShoulderLength = 0
					ToolCornerRadius = 0
					' Steps over the two elements after the end point; with the loop's own
					' increment, the next record's first element is read three past the end point.
					inx += 2

				Catch ex As Exception
					MsgBox("Cutsim Error:, Wrapup section." & vbCrLf & ex.Message & vbCrLf & inx)
				End Try
			End While

		Catch ex As Exception

			' Catches anything the per-field handlers did not, which ends the whole walk. cbskip
			' is then the index of the last record added, or -1 if none was added.
			MsgBox("Cutsim Error:, general trap. Netargs: " & NetArgs.Length & "|inx: " & inx.ToString & " Location: " & strloc & vbCrLf & "Affected Cutblock: " & cbskip & vbCrLf & ex.Message)
		End Try

	End Sub


End Class
