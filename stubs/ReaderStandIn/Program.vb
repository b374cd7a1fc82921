' Stand-in for the card reader device (skeleton; filled in by the reader stand-in work).
Module Program
    Sub Main(ByVal args As String())
    End Sub
End Module
