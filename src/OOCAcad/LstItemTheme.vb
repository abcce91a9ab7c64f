' Plain data holder for one theme list entry: ID, two names, a status and a DispRepVID. The
' constructors chain, each one adding a field to the previous one, so any field a shorter
' constructor does not set keeps its default ("-1" for both IDs, "" for the names, 0 for status).
Namespace OOCAcad
Public Class LstItemTheme
    Private pID As String = "-1"
    Private pName As String = ""
    Private pName2 As String = ""
    Private pStatus As Integer = 0
    ''' <summary>
    ''' Stays "-1" unless the four- or five-argument constructor or the property sets it.
    ''' </summary>
    Private pDispRepVID As String = "-1"

    Sub New()

    End Sub
    Sub New(ByVal ID As String, ByVal Name As String, ByVal Name2 As String)
        Call Me.New()
        Me.pID = ID
        Me.pName = Name
        Me.pName2 = Name2
    End Sub
    Sub New(ByVal ID As String, ByVal Name As String, ByVal Name2 As String, ByVal DispRepVID As String)
        Call Me.New(ID, Name, Name2)
        Me.pDispRepVID = DispRepVID
    End Sub
    ''' <summary>
    ''' Chains through every shorter constructor, so all five fields are set, in order ID, names,
    ''' DispRepVID, then Status.
    ''' </summary>
    Sub New(ByVal ID As String, ByVal Name As String, ByVal Name2 As String, ByVal DispRepVID As String, ByVal Status As Integer)
        Call Me.New(ID, Name, Name2, DispRepVID)
        Me.pStatus = Status
    End Sub

    Public Property ID() As String
        Get
            Return Me.pID
        End Get
        Set(ByVal value As String)
            Me.pID = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return Me.pName
        End Get
        Set(ByVal value As String)
            Me.pName = value
        End Set
    End Property
    Public Property Name2() As String
        Get
            Return Me.pName2
        End Get
        Set(ByVal value As String)
            Me.pName2 = value
        End Set
    End Property
    Public Property Status() As Integer
        Get
            Return Me.pStatus
        End Get
        Set(ByVal value As Integer)
            Me.pStatus = value
        End Set
    End Property
    Public Property DispRepVID() As String
        Get
            Return Me.pDispRepVID
        End Get
        Set(ByVal value As String)
            Me.pDispRepVID = value
        End Set
    End Property
End Class
End Namespace
