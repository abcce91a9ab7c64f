' Holds one display-representation entry for a list: an ID, name and description, a scale text M1,
' a scale ID M2, an active value and an exchange flag. The shorter constructor looks up M1 among
' OOCDispScaleColl entries by their "DispScale" text to find M2. The seven-argument constructor
' then overwrites M2 and Active. DrawScale works the other way, resolving M2 back to a numeric
' scale through the same collection, and caches the result until M2 is set again.
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports System.ComponentModel

Namespace OOCAcad
Public Class LstItemDispRep
    Private pID As String = "-1"
    Private pName As String = ""
    Private pDesc As String = ""
    ''' <summary>
    ''' Default scale text, which matches the 5000 that DrawScale falls back to when M2 cannot be
    ''' resolved.
    ''' </summary>
    Private pM1 As String = "5000"
    ''' <summary>
    ''' Keeps 10 when no scale entry matches M1 in the constructor.
    ''' </summary>
    Private pM2 As Integer = 10
    ''' <summary>
    ''' Cached result of DrawScale, valid only while pM2IsEvaluated is True.
    ''' </summary>
    Private pM2Evaluated As Double = 5000
    Private pM2IsEvaluated As Boolean = False
    Private pActive As Integer = 0
    Private pIsForExchange As Boolean = False

    Sub New()

    End Sub
    ''' <summary>
    ''' The first entry whose "DispScale" text equals M1 exactly supplies M2, and the loop stops
    ''' there. The comparison is on text, so with M1 "5000" an entry whose DispScale reads "5000.0"
    ''' would not match.
    ''' </summary>
    Sub New(ByVal ID As String, ByVal Name As String, ByVal Desc As String, ByVal M1 As String, ByVal OnlyForExchange As Boolean)
        Me.pID = ID
        Me.pName = Name
        Me.pDesc = Desc
        Me.pM1 = M1
        For Each myScale As OOCDispScale In OOC_UiMain.OOCConfigData.OOCDispScaleColl
            If myScale.Item("DispScale").ToString = Me.pM1 Then
                Me.pM2 = CInt(myScale.Item("ID"))
                Exit For
            End If
        Next
        Me.pActive = 0
        Me.pIsForExchange = OnlyForExchange
    End Sub
    Sub New(ByVal ID As String, ByVal Name As String, ByVal Desc As String, ByVal M1 As String, _
            ByVal M2 As Integer, ByVal Active As Integer, ByVal OnlyForExchange As Boolean)
        ' Runs the lookup constructor first, then replaces its M2 result with the given M2, so the
        ' explicit value always wins.
        Call Me.New(ID, Name, Desc, M1, OnlyForExchange)
        Me.pM2 = M2
        Me.pActive = Active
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
    Public Property Desc() As String
        Get
            Return Me.pDesc
        End Get
        Set(ByVal value As String)
            Me.pDesc = value
        End Set
    End Property
    Public Property M1() As String
        Get
            Return Me.pM1
        End Get
        Set(ByVal value As String)
            Me.pM1 = value
        End Set
    End Property
    Public Property M2() As Integer
        Get
            Return Me.pM2
        End Get
        Set(ByVal value As Integer)
            Me.pM2 = value
            ' Clears the cache so the next DrawScale read resolves the new M2 instead of returning
            ' the old scale.
            Me.pM2IsEvaluated = False
        End Set
    End Property
    ''' <summary>
    ''' Hidden from property grids. Example: with M2 = 3 and a collection entry keyed "3" whose
    ''' DispScale is "2500", the first read returns 2500 and caches it. If the key is missing, it
    ''' returns 5000 without caching, so every later read looks the key up again.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property DrawScale() As Double
        Get
            ' On Error Resume Next

            If Not Me.pM2IsEvaluated Then
                Dim myDrawScale As Double = 5000
                ' The collection is searched by key, so M2 must match a key's text form, not an
                ' entry's position.
                If OOC_UiMain.OOCConfigData.OOCDispScaleColl.Contains(Me.pM2.ToString) Then
                    Dim mySclObj As OOCDispScale = TryCast(OOC_UiMain.OOCConfigData.OOCDispScaleColl.Item(Me.pM2.ToString), OOCDispScale)
                    If Not mySclObj Is Nothing Then
                        Me.pM2Evaluated = CDbl(mySclObj.Item("DispScale"))
                        If Err.Number = 0 Then
                            Me.pM2IsEvaluated = True
                            myDrawScale = Me.pM2Evaluated
                        Else
                            Debug.WriteLine("duerfte nicht vorkommen LstItemDispRep.DrawScale(1)")
                        End If
                    End If
                End If
                Return myDrawScale
            Else
                Return Me.pM2Evaluated
            End If
            ' On Error GoTo 0
        End Get
    End Property
    Public Property Active() As Integer
        Get
            Return Me.pActive
        End Get
        Set(ByVal value As Integer)
            Me.pActive = value
        End Set
    End Property
    <Browsable(False)> _
    Public Property IsForExchange() As Boolean
        Get
            Return Me.pIsForExchange
        End Get
        Set(ByVal value As Boolean)
            Me.pIsForExchange = value
        End Set
    End Property
End Class
End Namespace
