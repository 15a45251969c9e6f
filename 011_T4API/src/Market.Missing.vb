Partial Public Class Market
    ''' <summary>
    ''' The expiry month shown with a format, such as "{0:MMM yyyy}"; see ExpiryDateDisplay.
    ''' </summary>
    Default Friend ReadOnly Property Item(ByVal format As String) As String
        Get
            Return ExpiryDateDisplay(format)
        End Get
    End Property
End Class
