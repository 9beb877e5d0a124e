' Returns the leading segment of an object's type namespace.
Namespace Msnp
  Friend Module RootNamespace
    Friend Function GetRootNamespace(ByVal obj As Object) As String
      Dim typeNamespace As String = obj.GetType.Namespace
      Dim dotIndex As Integer = typeNamespace.IndexOf(".")
      ' A namespace with no dot is returned whole; "A.B" gives "A".
      If dotIndex = -1 Then dotIndex = typeNamespace.Length

      Return typeNamespace.Substring(0, dotIndex)
    End Function
  End Module
End Namespace
