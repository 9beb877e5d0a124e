' A TreeView that shows an MSNP client's contact list as a two-level tree and draws every row
' itself. Group nodes sit at the top level, keyed by group Guid; contact nodes sit under each of
' their group nodes, keyed by passport name. Handlers for client events run on the UI thread and
' update the nodes through the Edit and Remove methods, while OnPaint and DrawNodes render rows,
' selection and status text. Group nodes must exist before contact nodes are added, so every
' rebuild processes the group list before the contact list.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Class ContactView
    Inherits TreeView

    Public Event ClientChanged(ByVal sender As Object, ByVal e As EventArgs)

    Protected Enum WM
        NULL = &H0
        ERASEBKGND = &H14
    End Enum

#Region "Constructors"
    Public Sub New()
        ' UserPaint hands all drawing to OnPaint. AllPaintingInWmPaint with double buffering,
        ' together with the empty OnPaintBackground, avoids a separate background erase and the
        ' flicker it causes.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        Me.SetStyle(ControlStyles.EnableNotifyMessage, True)
        ' With no plus/minus glyphs, OnMouseClick gives the way to expand or collapse a node:
        ' click an already selected node.
        Me.ShowPlusMinus = False
        ' DrawNodes uses ItemHeight as the height of each drawn row.
        Me.ItemHeight = 18
    End Sub

    ''' <summary>
    ''' Assigns the field directly, so ClientChanged is not raised and no nodes are built.
    ''' </summary>
    Public Sub New(ByVal client As Msnp.MsnpClient)
        Me.New()
        Me._client = client
    End Sub
#End Region

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to whichever client is assigned, and detach
    ''' from the one it replaces.
    ''' </summary>
    Protected WithEvents _client As Msnp.MsnpClient
    Public Property Client() As Msnp.MsnpClient
        Get
            Return Me._client
        End Get
        Set(ByVal value As Msnp.MsnpClient)
            ' Only swaps the client and notifies listeners; existing nodes are not rebuilt here.
            Me._client = value
            RaiseEvent ClientChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Protected Shadows ReadOnly Property Nodes() As TreeNodeCollection
        Get
            Return MyBase.Nodes
        End Get
    End Property

#Region "Contact/Group nodes manipulation"
    Protected Sub EditGroupNode(ByVal group As Msnp.Group)
        ' The string indexer returns Nothing for a missing key, which is how a new group gets its
        ' node created.
        Dim node As TreeNode = Me.Nodes(group.Guid)
        If node Is Nothing Then
            node = Me.Nodes.Add(group.Guid, Nothing)
        End If

        ' Counts every contact in the client's list that is in this group, including ones with no
        ' node. Five members with two not Offline give "Name (2/5)".
        Dim countOnline, countTotal As Integer
        countTotal = 0
        countOnline = 0
        For Each contact As Msnp.Contact In Me._client.ContactList
            If contact.Groups.Contains(group) Then
                countTotal += 1
                If contact.Status <> Msnp.Contact.OnlineStatus.Offline Then countOnline += 1
            End If
        Next
        node.Text = String.Format("{0} ({1}/{2})", group.Name, countOnline, countTotal)
    End Sub

    Protected Sub RemoveGroupNode(ByVal group As Msnp.Group)
        Me.Nodes.RemoveByKey(group.Guid)
    End Sub

    Protected Sub EditContactNodes(ByVal contact As Msnp.Contact)
        ' Only contacts with the Forward role that are messenger users get nodes.
        Dim forward As Boolean = contact.HasRole(Msnp.Contact.MemberRole.Forward)

        If forward Then
            If contact.IsMessengerUser Then
                For Each group As Msnp.Group In contact.Groups
                    Dim gn As TreeNode = Me.Nodes(group.Guid)
                    ' Groups without a node are skipped, which is why group nodes are built first.
                    If gn IsNot Nothing Then
                        Dim node As TreeNode = gn.Nodes(contact.PassportName)
                        If node Is Nothing Then
                            node = gn.Nodes.Add(contact.PassportName, Nothing)
                            ' Tag is set only when the node is created; DrawNodes reads it to get
                            ' the contact's status.
                            node.Tag = contact
                        End If

                        ' Any update to a contact reopens its group, even one the user collapsed.
                        If Not gn.IsExpanded Then gn.Expand()

                        Dim displayName As String = contact.DisplayName
                        If displayName Is Nothing Then displayName = contact.PassportName
                        node.Text = displayName
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the contact only from groups it still lists, so a node left under a group it has
    ''' already left stays.
    ''' </summary>
    Protected Sub RemoveContactNodes(ByVal contact As Msnp.Contact)
        If contact.IsMessengerUser Then
            For Each group As Msnp.Group In contact.Groups
                Dim gn As TreeNode = Me.Nodes(group.Guid)
                If gn IsNot Nothing Then
                    Dim node As TreeNode = gn.Nodes(contact.PassportName)
                    If node IsNot Nothing Then
                        gn.Nodes.Remove(node)
                    End If
                End If
            Next
        End If
    End Sub
#End Region

#Region "Nodes update"
    ''' <summary>
    ''' Clears the tree and rebuilds it from the client's current lists, groups first.
    ''' </summary>
    Protected Sub ResetAllNodes()
        Me.Nodes.Clear()
        For Each group As Msnp.Group In Me._client.GroupList
            EditGroupNode(group)
        Next
        For Each contact As Msnp.Contact In Me._client.ContactList
            EditContactNodes(contact)
        Next
    End Sub
#End Region

#Region "Drawing"
    ''' <summary>
    ''' Measures the whole text as a single character range. This overwrites the caller's
    ''' StringFormat measurable ranges, and RectangleF.Empty comes back unless exactly one region is
    ''' returned.
    ''' </summary>
    Protected Function MeasureString(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal layoutRect As RectangleF, ByVal stringFormat As StringFormat) As RectangleF
        Dim range As New CharacterRange(0, text.Length)
        stringFormat.SetMeasurableCharacterRanges(New CharacterRange() {range})
        Dim regions As Region() = g.MeasureCharacterRanges(text, font, layoutRect, stringFormat)
        If regions.Length = 1 Then Return regions(0).GetBounds(g)
        Return RectangleF.Empty
    End Function

    ''' <summary>
    ''' Draws each node in the collection, then recurses into its children only when it is expanded,
    ''' so contacts in collapsed groups are not painted.
    ''' </summary>
    Protected Sub DrawNodes(ByVal g As Graphics, ByVal nodes As TreeNodeCollection)
        Dim format As New StringFormat()

        Dim group As Msnp.Group = Nothing
        Dim contact As Msnp.Contact = Nothing
        Dim nodeText As String = Nothing
        Dim nodeAdditionalText As String = Nothing

        Dim node As TreeNode

        For Each node In nodes
            ' Relies on the tree having two levels: level 0 is a group, deeper levels are
            ' contacts.
            Dim isContact As Boolean = node.Level > 0
            If isContact Then
                contact = node.Tag
            Else
                group = node.Tag
            End If

            'text
            Dim rect As New Rectangle(node.Bounds.X, node.Bounds.Y + 2, Me.ClientRectangle.Right - rect.X, Me.ItemHeight)

            nodeText = node.Text
            ' A new StringFormat per node keeps ranges set by the previous MeasureString call from
            ' carrying over.
            format.Dispose()
            format = New StringFormat()
            format.FormatFlags = StringFormatFlags.NoWrap
            format.LineAlignment = StringAlignment.Center
            Dim font As Font, brush As Brush
            If isContact Then
                font = Me.Font
                brush = Brushes.Black
            Else
                font = New Font(Me.Font, FontStyle.Bold)
                brush = Brushes.SlateGray
            End If
            Dim textSizef As SizeF = Me.MeasureString(g, nodeText, font, rect, format).Size
            ' Four pixels of gap between the name and the status text.
            textSizef.Width += 4
            Dim rectText As Rectangle = rect
            ' Indent grows with level: a contact at level 1 starts 32 pixels right of its node
            ' bounds.
            rectText.X += (node.Level + 1) * 16
            Dim rectAdditional As Rectangle
            If isContact Then
                'additional text
                nodeAdditionalText = String.Format("({0})", Helper.GetNameFromStatus(contact.Status))
                rectAdditional = New Rectangle(rectText.X + textSizef.Width, rect.Y, rect.Width, rect.Height)
            End If

            If node.IsSelected Then
                ' The highlight spans the full client width and is filled before the text so the
                ' text draws on top.
                g.FillRectangle(Brushes.SkyBlue, New Rectangle(Me.ClientRectangle.Left, rect.Y, Me.ClientRectangle.Right, rect.Height))
            End If
            g.DrawString(nodeText, font, brush, rectText, format)
            If isContact Then g.DrawString(nodeAdditionalText, font, Brushes.DarkGray, rectAdditional, format)
            ' The bold group font is made for this node only.
            If Not isContact Then font.Dispose()

            If node.IsExpanded Then
                Me.DrawNodes(g, node.Nodes)
            End If
        Next
        format.Dispose()
    End Sub

    ''' <summary>
    ''' Left empty on purpose; OnPaint clears with BackColor itself.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.Clear(Me.BackColor)
        Me.DrawNodes(g, Me.Nodes)
    End Sub
#End Region

    ''' <summary>
    ''' Selection highlight is custom-drawn, so the control must repaint.
    ''' </summary>
    Protected Overrides Sub OnAfterSelect(ByVal e As System.Windows.Forms.TreeViewEventArgs)
        MyBase.OnAfterSelect(e)
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Newly shown children are drawn only by DrawNodes, so expanding triggers a repaint.
    ''' </summary>
    Protected Overrides Sub OnAfterExpand(ByVal e As System.Windows.Forms.TreeViewEventArgs)
        MyBase.OnAfterExpand(e)
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim target As TreeViewHitTestInfo = Me.HitTest(e.Location)
        ' HitTest gives no node for empty space, and then selection is left unchanged.
        If target.Node IsNot Nothing Then
            Dim wasSelected As Boolean = Me.SelectedNode Is target.Node
            Me.SelectedNode = target.Node
            ' A second click on the selected node toggles it, standing in for the hidden
            ' plus/minus glyphs.
            If wasSelected Then Me.SelectedNode.Toggle()
        End If
        MyBase.OnMouseClick(e)
    End Sub

#Region "_client events"
    Private Sub _client_ContactStatusChanged(ByVal sender As Object, ByVal e As Msnp.ContactStatusChangedEventArgs) Handles _client.ContactStatusChanged
        ' Client events may arrive off the UI thread; Invoke re-runs this handler synchronously on
        ' the UI thread and this call returns.
        If Me.InvokeRequired Then
            Me.Invoke(New EventHandler(Of Msnp.ContactStatusChangedEventArgs)(AddressOf _client_ContactStatusChanged), sender, e)
            Return
        End If

        Me.EditContactNodes(e.Contact)
        ' Each of the contact's groups is refreshed because its online count may have changed.
        For Each group As Msnp.Group In e.Contact.Groups
            Me.EditGroupNode(group)
        Next
        ' The status text is drawn by OnPaint, not held in the node, so it is repainted here.
        Me.Invalidate()
    End Sub

    Private Sub _client_UserContactListReceived(ByVal sender As Object, ByVal e As EventArgs) Handles _client.UserContactListReceived
        If Me.InvokeRequired Then
            Me.Invoke(New EventHandler(Of EventArgs)(AddressOf _client_UserContactListReceived), sender, e)
            Return
        End If

        ' Unlike ResetAllNodes this does not clear first, so existing nodes are updated in place
        ' and new ones added.
        For Each group As Msnp.Group In Me._client.GroupList
            Me.EditGroupNode(group)
        Next
        For Each contact As Msnp.Contact In Me._client.ContactList
            Me.EditContactNodes(contact)
        Next
    End Sub

    Private Sub _client_UserSignOut(ByVal sender As Object, ByVal e As Msnp.UserSignedOutEventArgs) Handles _client.UserSignOut
        If Me.InvokeRequired Then
            Me.Invoke(New EventHandler(Of Msnp.UserSignedOutEventArgs)(AddressOf _client_UserSignOut), sender, e)
            Return
        End If

        ' Rebuilds from whatever the client's lists hold after sign-out.
        Me.ResetAllNodes()
    End Sub
#End Region
End Class
