''' <summary>
''' Converts between easting/northing/height and latitude/longitude/altitude, with the constructor
''' choosing the conversion path once from the description string. A string containing "Integrated"
''' builds a pelrito.UKCoordSys set up from a grid file and a system index. Any other string is
''' treated as a file path and is read. Both conversion functions zero their outputs first, return
''' False when the integrated converter is absent or throws, and return True otherwise.
''' </summary>
Public Class DesktopCoordSysConverter

    Dim myPELRITOConvertor As pelrito.UKCoordSys

    Dim _bUsePFTools As Boolean = True

    Public Sub New(sDAT As String)

        If sDAT.Contains("Integrated") Then
            _bUsePFTools = False
            myPELRITOConvertor = New pelrito.UKCoordSys
            ' The fixed local OSTN15 grid file is preferred; if it is missing, OSTN02 under the
            ' folder from GetMyDaldarixFolder is used.
            Dim sTRN As String = "C:\DaldaRixLOCAL\Resources\OSTN15.TRN"
            If IO.File.Exists(sTRN) = False Then
                sTRN = pelritoUtils.GetMyDaldarixFolder() & "\Resources\OSTN02.TRN"
            End If
            ' The last matching check wins, so a string containing both "OSTN" and "ITM" gets
            ' index 3.
            Dim iIndex As Integer = 0
            If sDAT.Contains("OSTN") Then iIndex = 1
            If sDAT.Contains("75") Then iIndex = 2
            If sDAT.Contains("ITM") Then iIndex = 3

            ' A failed setup leaves the converter Nothing, so later conversions return False.
            If myPELRITOConvertor.SetCoordSystem(iIndex, sTRN) = False Then
                myPELRITOConvertor = Nothing
            End If
            pelritoUtils.logtofile("IntegratedLatlng:" & sTRN)

        Else
            _bUsePFTools = True
            ' A missing file ends construction early.
            If IO.File.Exists(sDAT) = False Then
                Exit Sub
            End If

            Dim stm As New IO.StreamReader(sDAT)
            Dim sFileContents As String = stm.ReadToEnd()
            stm.Close()

            Try
            Catch ex As Exception

            End Try

        End If


    End Sub

    Public Function ENZtoLatLngAlt(dE As Double, dN As Double, dZ As Double, ByRef dLat As Double, ByRef dLng As Double, ByRef dAlt As Double) As Boolean

        Try
            ' Because the outputs are cleared first, a False return leaves them at zero.
            dLat = 0.0
            dLng = 0.0
            dAlt = 0.0
            If _bUsePFTools Then

            Else
                If myPELRITOConvertor Is Nothing Then
                    Return False
                End If

                myPELRITOConvertor.ENZToLatLngAlt(dE, dN, dZ, dLat, dLng, dAlt)
            End If
        Catch

            Return False
        End Try

        Return True

    End Function

    Public Function LatLngAlttoENZ(dLat As Double, dLng As Double, dAlt As Double, ByRef dE As Double, ByRef dN As Double, ByRef dZ As Double) As Boolean

        Try
            dE = 0.0
            dN = 0.0
            dZ = 0.0
            If _bUsePFTools Then

            Else
                If myPELRITOConvertor Is Nothing Then
                    Return False
                End If
                myPELRITOConvertor.LatLngAltToENZ(dLat, dLng, dAlt, dE, dN, dZ)
            End If
        Catch

            Return False
        End Try

        Return True

    End Function

End Class
