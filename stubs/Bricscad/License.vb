' Stand-in for the maker's licence client, which is not to be had here. It always refuses: no key,
' setting or date makes it return the product version that means "licensed".
Namespace Licensing
    Public Class License
        ''' <summary>Asks whether this machine holds a licence: never, so the answer is never a version.</summary>
        Public Function Licensed(showMessages As Boolean, trial As Boolean, silent As Boolean) As String
            Return String.Empty
        End Function

        ''' <summary>Asks for an activation key: every key is refused.</summary>
        Public Function EnterActivationKey(key As String, serial As Long) As String
            Return String.Empty
        End Function
    End Class
End Namespace
