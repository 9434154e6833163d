Namespace App.Encoding
''' <summary>
''' The hidden string table. Its texts are not decoded here: every index returns String.Empty,
''' so a message carries only its variable part.
''' </summary>
Module Messages
    Friend Function GetString(ByVal index As Integer) As String
        Return String.Empty
    End Function
End Module
End Namespace
