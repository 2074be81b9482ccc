''' <summary>
''' Stand-in for the host program's table of hidden strings, which is not part of this library.
''' Lookup answers String.Empty for every key, so every call that needs a hidden string (a service
''' address, a field name, a cache file name, a message) fails or comes back empty.
''' </summary>
Friend NotInheritable Class StringTable
  Public Shared Function Lookup(ByVal key As Integer) As String
    Return String.Empty
  End Function
End Class
