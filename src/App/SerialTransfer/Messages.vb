Namespace App.SerialTransfer
''' <summary>
''' The lookup of the component's hidden strings. It holds no text and decodes nothing: every id
''' gives the same placeholder that names it, for example "#3975".
''' </summary>
Module Messages

    Friend Function GetText(ByVal id As Integer) As String
        Return "#" & id
    End Function

End Module
End Namespace
