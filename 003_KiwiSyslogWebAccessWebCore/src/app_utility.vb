Namespace app_utility

  ''' <summary>
  ''' Uppercase two-digit hex of each byte, the form in which Setup_SQLCEDB stores the administrator's
  ''' password hash, so that AuthUser compares like with like.
  ''' </summary>
  Public Class HexEncoding
    Public Shared Function ToHexString(ByVal bytes() As Byte) As String
      Return BitConverter.ToString(bytes).Replace("-", "")
    End Function
  End Class

End Namespace
