''' <summary>
''' Turns date/time text into packed integers and takes the last part of a slash-separated path;
''' each function swallows any exception and returns 0 or an empty string.
''' </summary>
Module CaldaNexModule

    Public Function TextDateToGoData(Value As String) As Integer
        Dim Ret As Integer = 0
        Try
            Dim TmpDate As Date = Date.Parse(Value).ToLocalTime
            ' Packs the local date as YYYYMMDD.
            Ret = (TmpDate.Year * 10000) + (TmpDate.Month * 100) + (TmpDate.Day)
        Catch ex As Exception

        End Try
        Return Ret
    End Function

    Public Function TextDateToGoTimeLong(Value As String) As Integer
        Dim Ret As Integer = 0
        Try
            Dim TmpDate As Date = Date.Parse(Value).ToLocalTime
            ' Packs the time as HHMMSS, so 14:05:09 gives 140509; midnight also yields 0, like a
            ' parse failure.
            Ret = (TmpDate.Hour * 10000) + (TmpDate.Minute * 100) + (TmpDate.Second)
        Catch ex As Exception

        End Try
        Return Ret
    End Function

    Public Function GetNodeName(Value As String) As String
        Dim Ret As String = ""
        Try
            Dim TmpSplitValue() As String = Value.Split("/")
            If TmpSplitValue.Count <> 0 Then
                ' "a/b/c " yields "c"; a trailing slash yields "".
                Ret = TmpSplitValue(TmpSplitValue.Count - 1).Trim
            End If
        Catch ex As Exception

        End Try
        Return Ret
    End Function
End Module
