Public Module Statics

    Private cIxletecRoot As String
    Public Property IxletecRoot As String
        Get
            Return cIxletecRoot
        End Get
        Set(value As String)
            cIxletecRoot = value
        End Set
    End Property

    Private cRF As RequestFlow = Nothing
    Public Property RF As RequestFlow
        Get
            ' Built on first read from IxletecRoot, so set the root beforehand. The root the
            ' instance settles on then replaces the configured one.
            If cRF Is Nothing Then
                cRF = New RequestFlow(cIxletecRoot)
                cIxletecRoot = cRF.IxletecRoot
            End If
            Return cRF
        End Get
        Set(value As RequestFlow)
            ' Assigning Nothing makes the next read build a fresh instance.
            cRF = value
        End Set
    End Property

End Module
