' Holds one KPI rating band: a name, a colour, a decimal start and end, and whether the values are
' percentages. It is built either from a data row or empty and set through its properties.
Option Strict On
Option Explicit On

Namespace KPIData
Public Class ExpandedKPIRatingsRange

    Private mID As Integer
    Public Property ID As Integer
        Get
            Return mID
        End Get
        Set(value As Integer)
            mID = value
        End Set
    End Property

    Private mName As String
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            mName = value
        End Set
    End Property

    Private mColour As String
    Public Property Colour As String
        Get
            Return mColour
        End Get
        Set(value As String)
            mColour = value
        End Set
    End Property

    Private mStart As Decimal
    Public Property RangeStart As Decimal
        Get
            Return mStart
        End Get
        Set(value As Decimal)
            mStart = value
        End Set
    End Property

    Private mEnd As Decimal
    Public Property RangeEnd As Decimal
        Get
            Return mEnd
        End Get
        Set(value As Decimal)
            mEnd = value
        End Set
    End Property

    Private mIsPercent As Boolean
    Public Property IsPercentage As Boolean
        Get
            Return mIsPercent
        End Get
        Set(value As Boolean)
            mIsPercent = value
        End Set
    End Property

    ''' <summary>
    ''' Expects the columns ID, Name, Colour, StartRange, EndRange and IsPercentage. With Option
    ''' Strict on, a DBNull in any of them makes its CType throw.
    ''' </summary>
    Public Sub New(ByVal ratingRow As DataRow)
        mID = CType(ratingRow("ID"), Integer)
        mName = CType(ratingRow("Name"), String)
        mColour = CType(ratingRow("Colour"), String)
        mStart = CType(ratingRow("StartRange"), Decimal)
        mEnd = CType(ratingRow("EndRange"), Decimal)
        mIsPercent = CType(ratingRow("IsPercentage"), Boolean)
    End Sub

    ''' <summary>
    ''' Leaves every field at its default until it is set through the properties.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
End Namespace
