' Stand-in for the text pool library, which can't be had here. It looks each text up, at every
' call, in BExTextPool.txt beside the program: one text a line, as REPORT,NUMBER=text.
Namespace com.sap.bi.et.Communication

    Public Class BExTextPool

        Public Shared Function BWTextReport(ByVal report As String, ByVal number As String, ByVal defaultText As String) As String
            Dim poolFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BExTextPool.txt")
            If File.Exists(poolFile) Then
                For Each line As String In File.ReadLines(poolFile)
                    If line.StartsWith(report & "," & number & "=") Then
                        Return line.Substring(report.Length + number.Length + 2)
                    End If
                Next
            End If
            Return defaultText
        End Function

    End Class

End Namespace
