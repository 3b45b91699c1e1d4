' Loads the navigation menu a user may see and keeps it as two flat lists, one of headers and one
' of items. GetMainMenu runs one stored procedure for the user and reads its rows in order. It
' adds a new MenuHeader each time a row's header ID differs from the previous row's, and it turns
' every row into a MenuItem tagged with that header ID. Callers link items to headers through
' HeaderID. They can ask each item, through ShowOnThisPage, whether it belongs on a given page;
' that check uses the page list built while the row is read.
Imports System.Data.SqlClient
Imports EasyServiceBusiness.Enums

Namespace AdminData
    Public Class MainMenu

        ''' <summary>
        ''' Plain holder for one menu group; GetMainMenu sets ListOrder to 999 when the database
        ''' gives no order.
        ''' </summary>
        Public Class MenuHeader
            Private mID As Integer
            Private mName As String
            Private mListOrder As Integer

            Public Property ID As Integer
                Get
                    Return mID
                End Get
                Set(value As Integer)
                    mID = value
                End Set
            End Property
            Public Property Name As String
                Get
                    Return mName
                End Get
                Set(value As String)
                    mName = value
                End Set
            End Property
            Public Property ListOrder As Integer
                Get
                    Return mListOrder
                End Get
                Set(value As Integer)
                    mListOrder = value
                End Set
            End Property
        End Class
        ''' <summary>
        ''' One entry of the menu, tied to its group by HeaderID rather than by nesting.
        ''' </summary>
        Public Class MenuItem
            Private mID As Integer
            Private mName As String
            Private mLink As String
            Private mListOrder As Integer
            ''' <summary>
            ''' The item type is stored as its integer value; the Type property converts it to and
            ''' from MenuItemType.
            ''' </summary>
            Private mTypeID As Integer
            Private mHeaderID As Integer
            Private mDefault As Boolean
            ''' <summary>
            ''' Page names the item is limited to; only AddCommaDelimitedPages creates this list, so
            ''' that method must run before ShowOnThisPage or ShowOnPages is used.
            ''' </summary>
            Private mPages As List(Of String)
            Private mNeverInSubMenu As Boolean

            Public Property ID As Integer
                Get
                    Return Me.mID
                End Get
                Set(value As Integer)
                    mID = value
                End Set
            End Property
            Public Property Name As String
                Get
                    Return Me.mName
                End Get
                Set(value As String)
                    mName = value
                End Set
            End Property
            Public Property Link As String
                Get
                    Return mLink
                End Get
                Set(value As String)
                    mLink = value
                End Set
            End Property
            Public Property ListOrder As Integer
                Get
                    Return mListOrder
                End Get
                Set(value As Integer)
                    mListOrder = value
                End Set
            End Property
            Public Property Type As MenuItemType
                Get
                    Return mTypeID
                End Get
                Set(value As MenuItemType)
                    mTypeID = value
                End Set
            End Property
            Public Property HeaderID As Integer
                Get
                    Return mHeaderID
                End Get
                Set(value As Integer)
                    mHeaderID = value
                End Set
            End Property
            Public Property IsDefault As Boolean
                Get
                    Return mDefault
                End Get
                Set(value As Boolean)
                    mDefault = value
                End Set
            End Property
            ''' <summary>
            ''' Returns the page list itself, typed as Object, so a caller that changes it also
            ''' changes what ShowOnThisPage checks.
            ''' </summary>
            ReadOnly Property ShowOnPages As Object
                Get
                    Return Me.mPages
                End Get
            End Property
            Public Property NeverShowInSubMenu As Boolean
                Get
                    Return mNeverInSubMenu
                End Get
                Set(value As Boolean)
                    mNeverInSubMenu = value
                End Set
            End Property

            ''' <summary>
            ''' Replaces any earlier page list. An empty string gives an empty list, which means no
            ''' restriction. Otherwise each comma-separated piece is kept as it is, so "Home,
            ''' Quotes" stores "Home" and " Quotes" with its leading space.
            ''' </summary>
            Public Sub AddCommaDelimitedPages(ByVal pages As String)
                mPages = New List(Of String)
                If Not pages.Equals(String.Empty) Then
                    For Each s As String In Split(pages, ",")
                        mPages.Add(s)
                    Next

                End If
            End Sub
            ''' <summary>
            ''' An empty page list means the item shows everywhere. Otherwise pageName is compared
            ''' to each entry without regard to case, so "quotes" matches "Quotes", and the item
            ''' shows only when a non-empty entry matches.
            ''' </summary>
            Public Function ShowOnThisPage(ByVal pageName As String) As Boolean
                Dim show As Boolean = True
                If mPages.Count > 0 Then
                    Dim match As String = mPages.Find(Function(x) UCase(x) = UCase(pageName))
                    show = Not String.IsNullOrEmpty(match)
                End If
                Return show
            End Function
        End Class
        ''' <summary>
        ''' Result of GetMainMenu; the constructor creates both lists, so a new instance is ready
        ''' for Add calls.
        ''' </summary>
        Public Class MenuData
            Private mHeaders As List(Of MenuHeader)
            Private mItems As List(Of MenuItem)
            Public Property Headers As List(Of MenuHeader)
                Get
                    Return mHeaders
                End Get
                Set(value As List(Of MenuHeader))
                    mHeaders = value
                End Set
            End Property
            Public Property Items As List(Of MenuItem)
                Get
                    Return mItems
                End Get
                Set(value As List(Of MenuItem))
                    mItems = value
                End Set
            End Property

            Public Sub New()
                mHeaders = New List(Of MenuHeader)
                mItems = New List(Of MenuItem)
            End Sub
        End Class
        ''' <summary>
        ''' Each row is one item that carries its header's columns. A header is added only when
        ''' HeaderID changes from the previous row, so rows must arrive grouped by header: IDs 3,3,5
        ''' give headers 3 and 5, while 3,5,3 gives three header entries with 3 listed twice.
        ''' lastHeaderID starts at 0, so leading rows whose HeaderID is null or 0 get no header
        ''' entry.
        ''' </summary>
        Public Shared Function GetMainMenu(ByVal userID As Integer) As MenuData
            Dim data As New MenuData
            Dim lastHeaderID As Integer = 0
            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cm As New SqlCommand("prSEL_MenuDALDEFENMenuByUserID", cn)
                    cm.Connection.Open()
                    cm.Parameters.AddWithValue("@UserID", userID)
                    cm.CommandType = CommandType.StoredProcedure
                    ' With CloseConnection, disposing the reader also closes the connection opened
                    ' above.
                    Using dr As SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                        While dr.Read
                            Dim headerID As Integer = IIf(IsDBNull(dr("HeaderID")), 0, dr("HeaderID"))
                            If headerID <> lastHeaderID Then
                                Dim menuHeader As New MenuHeader
                                menuHeader.ID = headerID
                                menuHeader.Name = IIf(IsDBNull(dr("HeaderName")), String.Empty, dr("HeaderName"))
                                ' A null list order becomes 999, here and for items below.
                                menuHeader.ListOrder = IIf(IsDBNull(dr("HeaderListOrder")), 999, dr("HeaderListOrder"))
                                lastHeaderID = headerID
                                data.Headers.Add(menuHeader)
                            End If
                            Dim menuItem As New MenuItem
                            menuItem.ID = IIf(IsDBNull(dr("ItemID")), 0, dr("ItemID"))
                            menuItem.ListOrder = IIf(IsDBNull(dr("ItemListOrder")), 999, dr("ItemListOrder"))
                            menuItem.Name = IIf(IsDBNull(dr("Name")), String.Empty, dr("Name"))
                            menuItem.Link = IIf(IsDBNull(dr("Link")), String.Empty, dr("Link"))
                            menuItem.Type = IIf(IsDBNull(dr("MenuItemTypeID")), 0, dr("MenuItemTypeID"))
                            menuItem.IsDefault = IIf(IsDBNull(dr("IsDefault")), False, dr("IsDefault"))
                            ' A null page list becomes an empty string, which
                            ' AddCommaDelimitedPages turns into an empty list, so the item shows
                            ' on every page.
                            menuItem.AddCommaDelimitedPages(IIf(IsDBNull(dr("OnlyShowOnPages")), String.Empty, dr("OnlyShowOnPages")))
                            menuItem.NeverShowInSubMenu = IIf(IsDBNull(dr("NeverShowInSubMenu")), False, dr("NeverShowInSubMenu"))
                            menuItem.HeaderID = headerID
                            data.Items.Add(menuItem)
                        End While
                    End Using
                End Using
            End Using
            Return data
        End Function

    End Class

End Namespace
