Namespace Msnp
  'Contains predicates common for multiple tasks
  Friend Class Predicates
    'Represents contact Cid the method used to find something is trying to match 
    Protected Shared _matchCid As Long
    'Represents passport name the method used to find something is trying to 
    'match
    Protected Shared _matchPassportName As String

    ''' <summary>
    ''' The match values are shared by every caller and thread, so concurrent searches can see each
    ''' other's value; set one right before each Find.
    ''' </summary>
    Public Shared WriteOnly Property MatchCid() As Long
      Set(ByVal value As Long)
        _matchCid = value
      End Set
    End Property
    Public Shared WriteOnly Property MatchPassportName() As String
      Set(ByVal value As String)
        _matchPassportName = value
      End Set
    End Property
    'Finds a contact by Cid
    Public Shared Function FindContactByCid( _
        ByVal obj As Contact) As Boolean
      If obj.Cid = _matchCid Then
        Return True
      Else
        Return False
      End If
    End Function
    'Finds a contact by passport name
    Public Shared Function FindContactByPassportName( _
        ByVal obj As Contact) As Boolean
      ' Matches only a whole, equal passport name.
      If obj.PassportName = _matchPassportName Then
        Return True
      Else
        Return False
      End If
    End Function
  End Class
End Namespace
