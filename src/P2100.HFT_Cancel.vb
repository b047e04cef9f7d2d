' Cancelling clears only the TRANSACTION_ACTIVE bit of TransactionStatus; an unmanaged transaction
' then also sends a fixed text through HFT_TextTD.
Partial Public Class P2100
    Implements _P2100

    Private Sub HFT_Cancel()
        TransactionStatus = TransactionStatus And (Not TransactionStatusEnum.TRANSACTION_ACTIVE)
        If Not ManagedTransaction Then
            HFT_TextTD("", "   V[LKOMMEN", "")
        End If
    End Sub

End Class
