Partial Public Class XboxApi
  ''' <summary>
  ''' Tag keys read back by GetTagValue; each value is the key that the parsers write for that
  ''' field.
  ''' </summary>
  Private Enum EnumTags As Byte
    Id = 1
    Album = 30
    Artist = 32
    Title = 65
    Streaming = 84
  End Enum

  Partial Private NotInheritable Class WebRequester
    ''' <summary>
    ''' What SendRequest returns: Text a decoded String, Binary a ResponseData.
    ''' </summary>
    Private Enum ResponseType
      Text
      Binary
    End Enum
  End Class
End Class
