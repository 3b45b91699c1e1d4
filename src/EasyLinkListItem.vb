''' <summary>
''' Holds a value and a display text as two strings; the empty constructor leaves both Nothing,
''' while the other sets the value from its first argument and the text from its second.
''' </summary>
Public Class EasyLinkListItem
    Private mValue As String
    Public Property Value() As String
        Get
            Return mValue
        End Get
        Set(ByVal value As String)
            mValue = value
        End Set
    End Property

    Private mText As String
    Public Property Text() As String
        Get
            Return mText
        End Get
        Set(ByVal value As String)
            mText = value
        End Set
    End Property

    Public Sub New()

    End Sub
    Public Sub New(ByVal theValue As String, ByVal theText As String)
        mValue = theValue
        mText = theText
    End Sub

End Class
