' Turns one comma-separated total station record into an observation record. UnPackLine fills the
' fields from the line, CoorindateObservation supplies the point that gets written, and
' ToObservationJSON renders one JSON-style record ending in a comma. UnPackLine must run first,
' because the other two read only what it stored. ptMovement is only read here.
Imports fenveNia

Partial Class frmExtras
    Partial Private Class TotalStnObs
        Public sObsID As String
        Public sFace As String
        Public dSD As Double
        Public dHA As Double
        Public dVA As Double
        Public dE As Double
        Public dN As Double
        Public dZ As Double
        Public ptDeltasFromStation As New pelritoMaths.dPT3d(0, 0, 0)
        Public ptMovement As New pelritoMaths.dPT3d(0, 0, 0)
        ''' <summary>
        ''' Fields are picked by position: 0 point name, 1 code, 2 GPS week, 4 seconds of week, 6
        ''' face, 7 slope distance, 10 and 12 the horizontal and vertical angles, and 19 to 21 the
        ''' grid coordinates.
        ''' </summary>
        Public Sub UnPackLine(sLine)
            Dim sPtName = pelritoUtils.getCSVField(0, sLine, ",")
            Dim sCode = pelritoUtils.getCSVField(1, sLine, ",")
            Dim sWeek = pelritoUtils.getCSVField(2, sLine, ",")
            Dim sSec = pelritoUtils.getCSVField(4, sLine, ",")
            Dim sObsFace = pelritoUtils.getCSVField(6, sLine, ",")
            Dim sSD = pelritoUtils.getCSVField(7, sLine, ",")
            Dim sHA = pelritoUtils.getCSVField(10, sLine, ",")
            Dim sVA = pelritoUtils.getCSVField(12, sLine, ",")
            Dim dEast = pelritoUtils.getCSVFieldN(19, sLine, ",")
            Dim dNorth = pelritoUtils.getCSVFieldN(20, sLine, ",")
            Dim dElev = pelritoUtils.getCSVFieldN(21, sLine, ",")

            ' Time counts from the GPS epoch of 6 January 1980, so week 2 with 3600 seconds gives
            ' 20 January 1980 01:00.
            dtObsTime = New Date(1980, 1, 6)
            dtObsTime = dtObsTime.AddDays(pelritoUtils.ToDouble(sWeek) * 7)
            dtObsTime = dtObsTime.AddSeconds(pelritoUtils.ToDouble(sSec))
            sObsID = sPtName
            sName = sCode
            sFace = sObsFace
            ' Angles arrive with 400 units per full circle and are stored in degrees, so 100
            ' becomes 90.
            dHA = pelritoUtils.ToDouble(sHA) / 400 * 360
            dVA = pelritoUtils.ToDouble(sVA) / 400 * 360
            dSD = pelritoUtils.ToDouble(sSD)
            dE = pelritoUtils.getCSVFieldN(19, sLine, ",")
            dN = pelritoUtils.getCSVFieldN(20, sLine, ",")
            dZ = pelritoUtils.getCSVFieldN(21, sLine, ",")
            ' The deltas are computed from the origin using both angles in radians and the slope
            ' distance, with ptDeltasFromStation's X, Y and Z as the final arguments.
            pelritoMaths.BrgDistCalc3D(0, 0, 0, pelritoMaths.asRads(dHA), pelritoMaths.asRads(dVA), dSD, ptDeltasFromStation.X, ptDeltasFromStation.Y, ptDeltasFromStation.Z)
        End Sub
        Public Function ToObservationJSON() As String
            Dim pt As pelritoMaths.dPT3d = CoorindateObservation()
            ' Replace drops every run of five zeros in the tick count, so 12340000000 becomes
            ' 123400.
            Dim sNewLine = pelritoUtils.mkJSONpair("_FOID", "K-4D-" & sName & "-" & dtObsTime.Ticks.ToString.Replace("00000", "")) & ","
            sNewLine &= pelritoUtils.mkJSONpair("_GEOM", pt.asWKT) & ","
            sNewLine &= pelritoUtils.mkJSONpair("_EDITTED", pelritoUtils.StandardDate(dtObsTime, True)) & ","
            sNewLine &= pelritoUtils.mkJSONpair("_CLASS", "Observation") & ","
            sNewLine &= pelritoUtils.mkJSONpair("ObsName", sName) & ","
            sNewLine &= pelritoUtils.mkJSONpair("ObsID", sObsID) & ","
            sNewLine &= pelritoUtils.mkJSONpair("dE", ptMovement.X.ToString("0.000")) & ","
            sNewLine &= pelritoUtils.mkJSONpair("dN", ptMovement.Y.ToString("0.000")) & ","
            sNewLine &= pelritoUtils.mkJSONpair("dZ", ptMovement.Z.ToString("0.000")) & ","
            ' dToT is the 3D length of the movement, so (3, 4, 0) gives 5.000.
            Dim dToT As Double = pelritoMaths.GetDist3d(0, 0, 0, ptMovement.X, ptMovement.Y, ptMovement.Z)
            sNewLine &= pelritoUtils.mkJSONpair("dToT", dToT.ToString("0.000")) & ","
            Return "{" & sNewLine.Trim(",") & "},"
        End Function
        ''' <summary>
        ''' The returned point holds dE, dN and dZ as read from the line.
        ''' </summary>
        Public Function CoorindateObservation() As pelritoMaths.dPT3d
            Dim ptStationBase As New pelritoMaths.dPT3d(523381.816, 273427.061, 50)
            Dim ptPos As New pelritoMaths.dPT3d(0, 0, 0)
            ptPos.X = ptStationBase.X + ptDeltasFromStation.X
            ptPos.Y = ptStationBase.Y + ptDeltasFromStation.Y
            ptPos.Z = ptStationBase.Z + ptDeltasFromStation.Z
            ptPos.X = dE
            ptPos.Y = dN
            ptPos.Z = dZ
            Return ptPos
        End Function

    End Class
End Class
