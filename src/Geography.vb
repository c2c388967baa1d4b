Friend Module Geography
    ''' <summary>The tangent of an angle given in degrees.</summary>
    Friend Function Mytan(nDegrees As Double) As Double
        Return Math.Tan(nDegrees * D2R)
    End Function

    ''' <summary>
    ''' Reads a position or height: decimal degrees such as "-1.25", or degrees, minutes and
    ''' seconds separated by spaces, with an optional leading N, S, E or W (S and W are negative).
    ''' bRadians returns radians instead of degrees.
    ''' </summary>
    Friend Function GetNumericPos(sPos As String, bRadians As Boolean) As Double
        Dim s As String = sPos.Trim.ToUpperInvariant
        Dim nSign As Double = 1
        If s <> "" AndAlso "NSEW".Contains(s(0)) Then
            If s(0) = "S"c Or s(0) = "W"c Then nSign = -1
            s = s.Substring(1)
        End If

        Dim nPos As Double = 0
        Dim nScale As Double = 1
        For Each sPart As String In s.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            nPos += Double.Parse(sPart, Globalization.CultureInfo.InvariantCulture) / nScale
            nScale *= 60
        Next
        nPos *= nSign
        If bRadians Then nPos *= D2R
        Return nPos
    End Function
End Module
