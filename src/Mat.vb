''' <summary>
''' Builds unit direction vectors by projecting an I/J/K direction onto one coordinate plane and
''' normalising it within that plane. It also forwards angle and vector-length calculations to
''' mdlMath. Every method catches exceptions, logs the stack trace to the settings folder, and
''' returns a neutral value: a zero vector, or 0.
''' </summary>
Public Class Mat

	Public Structure Vector
		Dim I As Double
		Dim J As Double
		Dim K As Double
	End Structure

	Public Function ProjectedVector(ByVal FolderAlleUserSettings As String, ByVal ProjPlane As String, ByVal I As Double, ByVal J As Double, ByVal K As Double) As Vector
		Try
			'Maschinenkoordinatensystem

			Dim PV As Vector = New Vector()

			' ToUpper makes the match case-insensitive, and both letter orders name the same
			' plane. Any other text matches no case, so the all-zero default vector is returned.
			Select Case ProjPlane.ToUpper

				Case "XY", "YX"
					PV.K = 0.0

					' The third component is dropped and the remaining pair scaled to length 1.
					' Example: I=3, J=4 gives length 5, so the result is (0.6, 0.8, 0).
					If Math.Pow(I, 2.0) + Math.Pow(J, 2.0) <> 0 Then
						PV.I = I / Math.Sqrt(Math.Pow(I, 2) + Math.Pow(J, 2.0))
						PV.J = J / Math.Sqrt(Math.Pow(I, 2) + Math.Pow(J, 2.0))
					Else
						' A direction with no component in the plane falls back to the unit X
						' axis.
						PV.I = 1.0
						PV.J = 0.0
					End If

				Case "YZ", "ZY"
					PV.I = 0.0

					If Math.Pow(J, 2.0) + Math.Pow(K, 2.0) <> 0 Then
						PV.J = J / Math.Sqrt(Math.Pow(J, 2) + Math.Pow(K, 2.0))
						PV.K = K / Math.Sqrt(Math.Pow(J, 2) + Math.Pow(K, 2.0))
					Else
						' In the YZ and ZX planes, a zero in-plane component falls back to the
						' unit Z axis instead.
						PV.J = 0.0
						PV.K = 1.0
					End If

				Case "ZX", "XZ"
					PV.J = 0.0

					If Math.Pow(I, 2.0) + Math.Pow(K, 2.0) <> 0 Then
						PV.I = I / Math.Sqrt(Math.Pow(I, 2) + Math.Pow(K, 2.0))
						PV.K = K / Math.Sqrt(Math.Pow(I, 2) + Math.Pow(K, 2.0))
					Else
						PV.I = 0.0
						PV.K = 1.0
					End If


			End Select

			Return PV

		Catch ex As Exception
			mdlFunktionen.DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
		End Try

		' Nothing for a Structure yields the default vector, with all three components 0.
		Return Nothing

	End Function

    ''' <summary>
    ''' Calls the function CalculatedAngle_Deg360 in the module mdlMath
    ''' </summary>
    ''' <param name="ToTheAchsis">Perpendicular to: X, Y or Z</param>
    Public Function GetDeg360Angle(ByVal FolderAlleUserSettings As String, ByVal ToTheAchsis As String, ByVal I As Double, ByVal J As Double, ByVal K As Double) As Double
		Try
			' A failure in mdlMath returns 0, so callers cannot tell it apart from a real angle of
			' 0.
			Return mdlMath.CalculatedAngle_Deg360(FolderAlleUserSettings, ToTheAchsis, I, J, K)

		Catch ex As Exception
			mdlFunktionen.DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
		End Try

		Return 0

	End Function

    ''' <summary>
    ''' Calls the function CalculatedAngle_ABC in the module mdlMath
    ''' </summary>
    ''' <param name="OutputDirectionABC">The current axis angle A, B or C</param>
    Public Function GetABCAngle(ByVal FolderAlleUserSettings As String, ByVal OutputDirectionABC As String, ByVal I As Double, ByVal J As Double, ByVal K As Double) As Double
		Try
			Return mdlMath.CalculatedAngle_ABC(FolderAlleUserSettings, OutputDirectionABC, I, J, K)

		Catch ex As Exception
			mdlFunktionen.DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
		End Try

		Return 0

	End Function

    ''' <summary>
    ''' Calculates the vector length from the current angle
    ''' </summary>
    Public Function GetVector(ByVal FolderAlleUserSettings As String, ByVal Angle As Double) As Double
		Try
			Return mdlMath.CalculatedVector(FolderAlleUserSettings, Angle)

		Catch ex As Exception
			mdlFunktionen.DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
		End Try

		Return 0

	End Function

    ''' <summary>
    ''' Calculates the angle from the given vector
    ''' </summary>
    Public Function GetAngle(ByVal FolderAlleUserSettings As String, ByVal Vector As Double) As Double
		Try
			Return mdlMath.CalculatedAngle(FolderAlleUserSettings, Vector)

		Catch ex As Exception
			mdlFunktionen.DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
		End Try

		Return 0

	End Function

End Class
