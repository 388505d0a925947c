Namespace Global.myPractice.MPPresenter

    Public Class TransactionHistoryFormatter

        ''' <summary>
        ''' The history with a new first line (date and time, user, note and detail), the earlier
        ''' history after it.
        ''' </summary>
        Public Shared Function TransactionEdited(history As String, user As String, detail As String, note As String) As String
            Dim entry = $"{Date.Now:yyyy-MM-dd HH:mm:ss} {user}: {note}" & If(String.IsNullOrEmpty(detail), "", " " & detail)
            Return If(String.IsNullOrEmpty(history), entry, entry & Environment.NewLine & history)
        End Function

    End Class

End Namespace

Namespace Global.MPData

    Public Class DataTableBuilder

        ''' <summary>
        ''' The rows of a report, run on the practice database behind XpoDefault.DataLayer.
        ''' </summary>
        Public Function GetDataTableReport(sql As String) As DataTable
            Using cmd = XpoDefault.DataLayer.Connection.CreateCommand
                cmd.CommandText = sql
                Dim table As New DataTable
                Using reader = cmd.ExecuteReader
                    table.Load(reader)
                End Using
                Return table
            End Using
        End Function

    End Class

End Namespace

Namespace Global.MPLicense

    Public Class Config

        Public Shared Function getXeroCertificatePassword() As String
            Return myPractice.Data.Utils.GetSetting("XeroCertificatePassword")
        End Function

    End Class

End Namespace
