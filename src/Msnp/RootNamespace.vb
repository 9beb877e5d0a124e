Namespace Msnp
  Friend Module RootNamespace
    Friend Function GetRootNamespace(ByVal obj As Object) As String
      ' Text before the first dot: "MessengerDotNET.Msnp" gives "MessengerDotNET"; without a dot,
      ' the whole namespace. A type in no namespace makes this throw.
      Dim _namespace As String = obj.GetType.Namespace
      Dim dotIndex As Integer = _namespace.IndexOf(".")
      If dotIndex = -1 Then dotIndex = _namespace.Length

      Return _namespace.Substring(0, dotIndex)
    End Function
  End Module
End Namespace
