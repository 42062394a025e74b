' Converts a duration in seconds into German text showing days, hours and minutes, and logs any
' conversion error through WriteLog.
Partial Module EscalationModule

    Public Function getFormatedDate(tmpSeconds As Double) As String
        Dim debug As Boolean = False
        Dim rtnStr As String
        Dim min As Double
        Dim hours As Double
        Dim days As Integer
        Dim retStr As String

        Dim hoursInt As Integer
        Dim minInt As Integer
        Dim daysInt As Integer

        Try

            Dim secs As Double = tmpSeconds Mod 60
            min = (tmpSeconds / 60 Mod 60)
            hours = ((tmpSeconds / 3600) Mod 24)
            days = CInt(Int(tmpSeconds / 86400))
            If (DEBUG_MODE) And debug Then
                lo = "[" + CStr(Now) + "] " + vbTab + "(getFormatedDate-DEBUG): " + vbTab + "tmpSeconds: [" + CStr(tmpSeconds) + "]; min: [" + CStr(min) + "]; hours: [" + CStr(hours) + "]; days: [" + CStr(days) + "]"
                Call WriteLog(lo)
            End If
            ' Fractional seconds are dropped, then whole days, hours and minutes are peeled off
            ' with integer division and Mod, e.g. 90061 gives 1 day, then 3661 gives 1 hour, then
            ' 61 gives 1 minute, and the leftover second is discarded.
            tmpSeconds = Int(tmpSeconds)
            days = CInt(tmpSeconds \ (60 * 60 * 24))
            tmpSeconds = tmpSeconds Mod (60 * 60 * 24)
            hours = tmpSeconds \ (60 * 60)
            tmpSeconds = tmpSeconds Mod (60 * 60)
            min = Math.Round(tmpSeconds \ 60)
            tmpSeconds = tmpSeconds Mod 60
            If (DEBUG_MODE) And debug Then
                lo = "[" + CStr(Now) + "] " + vbTab + "(getFormatedDate-DEBUG): " + vbTab + "( neue Methode: )" + "tmpSeconds : [" + CStr(tmpSeconds) + "]; min: [" + CStr(minInt) + "]; hours: [" + CStr(hoursInt) + "]; days: [" + CStr(daysInt) + "]"
                Call WriteLog(lo)
            End If

            ' Leading zero units are left out, seconds never appear, and anything under a minute
            ' reads "0 Minuten".
            If days > 0 Then
                retStr = CStr(days) & " Tag(en), " & CStr(hours) & " Stunde(n), " & CStr(min) & " Minuten"
            Else
                If hours > 0 Then
                    retStr = CStr(hours) + " Stunde(n), " & CStr(min) & " Minuten"
                Else
                    retStr = CStr(min) + " Minuten"
                End If
            End If
            rtnStr = retStr
        Catch ex As Exception
            ' Any exception yields an empty string instead of propagating.
            lo = "[" + CStr(Now) + "] " + vbTab + "(ERROR,getFormatedDate): " & CStr(Err.Number) + ", " & Err.Description
            WriteLog(lo)
            rtnStr = ""
        End Try
        getFormatedDate = rtnStr

    End Function

End Module
