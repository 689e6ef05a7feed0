''' <summary>
''' Builds a transaction's history text, one line per change.
''' </summary>
Public Class TransactionHistoryFormatter

    ''' <summary>The history with a line added: when, who, the amount and the note.</summary>
    Public Shared Function TransactionEdited(history As String, userName As String, amount As String, note As String) As String
        Dim line = $"{Date.Now:yyyy-MM-dd HH:mm:ss} {userName}: {amount} - {note}"
        If String.IsNullOrEmpty(history) Then Return line
        Return history & Environment.NewLine & line
    End Function

End Class
