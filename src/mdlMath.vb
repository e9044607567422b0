Imports System
Imports System.Math
Imports System.String

''' <summary>
''' Each function here converts between a direction component and an angle in degrees; on an
''' exception each passes the stack trace and FolderAlleUserSettings to
''' DebugdateiSchreibenUndSchliessen and then returns Nothing, which for a Double is 0.
''' </summary>
Module mdlMath
    ''' <summary>
    ''' Function calculates the angle (0-359°) of direction vectors
    ''' </summary>
    ''' <param name="I">X Vector</param>
    ''' <param name="J">Y Vector</param>
    ''' <param name="K">Z Vector</param>
    Public Function CalculatedAngle_Deg360(ByVal FolderAlleUserSettings As String, ByVal ToTheAchsis As String, ByVal I As Double, ByVal J As Double, ByVal K As Double) As Double
        Try

            ' Quadrant stays 0 when the chosen component lies outside -1..1 or ToTheAchsis is not
            ' "X", "Y" or "Z"; no case then returns, and the function falls through to return 0.
            Dim Quadrant As Integer = 0

            Select Case ToTheAchsis
                Case "X"
                    ' Zero counts as positive in both tests, so a component of exactly 0 with a
                    ' sign selector of 0 lands in quadrant 1.
                    If I >= 0 And I <= 1 Then
                        Select Case K
                            Case Is >= 0
                                Quadrant = 1
                            Case Is < 0
                                Quadrant = 4
                        End Select
                    End If
                    If I < 0 And I >= -1 Then
                        Select Case K
                            Case Is >= 0
                                Quadrant = 2
                            Case Is < 0
                                Quadrant = 3
                        End Select
                    End If
                    ' Acos alone only reaches 0..180, so quadrants 1 and 2 return it directly
                    ' while 3 and 4 mirror it to 360 minus the angle; e.g. I = 0.5, K = -0.2 gives
                    ' Acos 60, quadrant 4, result 300, and I = -0.5, K = -0.2 gives 120, quadrant
                    ' 3, result 240.
                    Select Case Quadrant
                        Case 1
                            Return Math.Acos(I) * 180 / Math.PI
                        Case 2
                            Return Math.Acos(I) * 180 / Math.PI
                        Case 3
                            ' 180 - a + 180 equals 360 - a, the same formula as quadrant 4.
                            Return 180 - Math.Acos(I) * 180 / Math.PI + 180
                        Case 4
                            Return 360 - Math.Acos(I) * 180 / Math.PI
                    End Select

                Case "Y"
                    If J >= 0 And J <= 1 Then
                        Select Case K
                            Case Is >= 0
                                Quadrant = 1
                            Case Is < 0
                                Quadrant = 4
                        End Select
                    End If
                    If J < 0 And J >= -1 Then
                        Select Case K
                            Case Is >= 0
                                Quadrant = 2
                            Case Is < 0
                                Quadrant = 3
                        End Select
                    End If
                    Select Case Quadrant
                        Case 1
                            Return Math.Acos(J) * 180 / Math.PI
                        Case 2
                            Return Math.Acos(J) * 180 / Math.PI
                        Case 3
                            Return 180 - Math.Acos(J) * 180 / Math.PI + 180
                        Case 4
                            Return 360 - Math.Acos(J) * 180 / Math.PI
                    End Select

                Case "Z"
                    If I >= 0 And I <= 1 Then
                        Select Case J
                            Case Is >= 0
                                Quadrant = 1
                            Case Is < 0
                                Quadrant = 4
                        End Select
                    End If
                    If I < 0 And I >= -1 Then
                        Select Case J
                            Case Is >= 0
                                Quadrant = 2
                            Case Is < 0
                                Quadrant = 3
                        End Select
                    End If
                    Select Case Quadrant
                        Case 1
                            Return Math.Acos(I) * 180 / Math.PI
                        Case 2
                            Return Math.Acos(I) * 180 / Math.PI
                        Case 3
                            Return 180 - Math.Acos(I) * 180 / Math.PI + 180
                        Case 4
                            Return 360 - Math.Acos(I) * 180 / Math.PI
                    End Select
            End Select
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try

        ' Reached after a caught exception or when no quadrant matched; Nothing converts to 0 for
        ' a Double, so the caller receives the same value as a true 0° angle.
        Return Nothing
    End Function
    Public Function CalculatedAngle_ABC(ByVal FolderAlleUserSettings As String, ByVal OutputDirection As String, ByVal I As Double, ByVal J As Double, ByVal K As Double) As Double
        Try
            Dim Quadrant As Integer = 0

            Select Case OutputDirection
                Case "A"
                    If I >= 0 And I <= 1 Then
                        Select Case K
                            Case Is >= 0
                                Quadrant = 1
                            Case Is < 0
                                Quadrant = 4
                        End Select
                    End If
                    If I < 0 And I >= -1 Then
                        Select Case K
                            Case Is >= 0
                                Quadrant = 2
                            Case Is < 0
                                Quadrant = 3
                        End Select
                    End If
                    Select Case Quadrant
                        Case 1
                            Return Math.Acos(I) * 180 / Math.PI
                        Case 2
                            Return Math.Acos(I) * 180 / Math.PI
                        Case 3
                            Return 180 - Math.Acos(I) * 180 / Math.PI + 180
                        Case 4
                            Return 360 - Math.Acos(I) * 180 / Math.PI
                    End Select

                Case "B"
                    ' Worked example: B with J = 0 and K = -1 gives Acos 90, quadrant 4, result
                    ' 270.
                    If J >= 0 And J <= 1 Then
                        Select Case K
                            Case Is >= 0
                                Quadrant = 1
                            Case Is < 0
                                Quadrant = 4
                        End Select
                    End If
                    If J < 0 And J >= -1 Then
                        Select Case K
                            Case Is >= 0
                                Quadrant = 2
                            Case Is < 0
                                Quadrant = 3
                        End Select
                    End If
                    Select Case Quadrant
                        Case 1
                            Return Math.Acos(J) * 180 / Math.PI
                        Case 2
                            Return Math.Acos(J) * 180 / Math.PI
                        Case 3
                            Return 180 - Math.Acos(J) * 180 / Math.PI + 180
                        Case 4
                            Return 360 - Math.Acos(J) * 180 / Math.PI
                    End Select

                Case "C"
                    If I >= 0 And I <= 1 Then
                        Select Case J
                            Case Is >= 0
                                Quadrant = 1
                            Case Is < 0
                                Quadrant = 4
                        End Select
                    End If
                    If I < 0 And I >= -1 Then
                        Select Case J
                            Case Is >= 0
                                Quadrant = 2
                            Case Is < 0
                                Quadrant = 3
                        End Select
                    End If
                    Select Case Quadrant
                        Case 1
                            Return Math.Acos(I) * 180 / Math.PI
                        Case 2
                            Return Math.Acos(I) * 180 / Math.PI
                        Case 3
                            Return 180 - Math.Acos(I) * 180 / Math.PI + 180
                        Case 4
                            Return 360 - Math.Acos(I) * 180 / Math.PI
                    End Select
            End Select
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the angle in degrees for one component, in 0..180 with no quadrant mirroring; e.g.
    ''' Vector = 0 gives 90 and -1 gives 180. Math.Acos yields NaN rather than throwing for a value
    ''' outside -1..1.
    ''' </summary>
    Public Function CalculatedAngle(ByVal FolderAlleUserSettings As String, ByVal Vector As Double) As Double
        Try
            Return Math.Acos(Vector) * 180 / Math.PI
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Function calculates direction vectors (0-359°)
    ''' </summary>
    ''' <param name="Angle">Angle</param>
    ''' <returns>Vector</returns>
    Public Function CalculatedVector(ByVal FolderAlleUserSettings As String, ByVal Angle As Double) As Double
        Try
            ' Converts degrees to radians before Cos, so 60 gives 0.5 and 300 also gives 0.5; this
            ' inverts CalculatedAngle only for angles 0..180, since Cos loses the half-turn that
            ' the quadrant functions recover from a second component.
            Return Math.Cos(Angle * Math.PI / 180)
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return Nothing
    End Function
End Module
