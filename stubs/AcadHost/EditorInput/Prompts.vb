' Stand-in for the CAD host (AutoCAD .NET API): Autodesk.AutoCAD.EditorInput prompt options and results. Not the real product.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        None = 5000
        OK = 5100
        Modeless = 5027
        Other = 5028
        [Error] = -5001
        Cancel = -5002
        Keyword = -5005
    End Enum

    ''' <summary>Keywords a prompt accepts; input matches a keyword or a unique start of it (case-insensitive).</summary>
    Public Class KeywordCollection
        Private ReadOnly pList As New List(Of String)
        Public Property [Default] As String

        Public Sub Add(globalName As String)
            pList.Add(globalName)
        End Sub

        ''' <summary>The keyword the input stands for, or Nothing.</summary>
        Friend Function Match(input As String) As String
            Dim t As String = input.Trim().TrimStart("_"c)
            If t.Length = 0 Then Return Nothing
            Dim exact = pList.FirstOrDefault(Function(k) String.Equals(k, t, StringComparison.OrdinalIgnoreCase))
            If exact IsNot Nothing Then Return exact
            ' Any unique start of a keyword matches here, unlike AutoCAD, where the accepted
            ' abbreviation comes from the keyword's capital letters.
            Dim hits = pList.Where(Function(k) k.StartsWith(t, StringComparison.OrdinalIgnoreCase)).ToList()
            Return If(hits.Count = 1, hits(0), Nothing)
        End Function

        Friend Function DisplayText() As String
            Return If(pList.Count = 0, "", " [" & String.Join("/", pList) & "]")
        End Function
    End Class

    Public MustInherit Class PromptOptions
        Public Property Message As String
        Public Property AppendKeywordsToMessage As Boolean = True
        Public ReadOnly Property Keywords As New KeywordCollection
        Protected Sub New(message As String)
            Me.Message = message
        End Sub
        ''' <summary>The prompt as shown: "Message [Kw1/Kw2] &lt;default&gt;: ".</summary>
        Friend Function FullMessage(Optional defaultText As String = Nothing) As String
            Dim m As String = If(Message, "")
            Dim kw As String = If(AppendKeywordsToMessage AndAlso Not m.Contains("["), Keywords.DisplayText(), "")
            If defaultText Is Nothing AndAlso Not String.IsNullOrEmpty(Keywords.Default) Then defaultText = Keywords.Default
            Dim def As String = If(defaultText Is Nothing, "", " <" & defaultText & ">")
            If kw.Length = 0 AndAlso def.Length = 0 Then Return m
            Dim t As String = m.TrimEnd()
            If t.EndsWith(":") Then t = t.Substring(0, t.Length - 1).TrimEnd()
            Return t & kw & def & ": "
        End Function
    End Class

    Public Class PromptStringOptions
        Inherits PromptOptions
        Public Property AllowSpaces As Boolean
        Public Property DefaultValue As String = ""
        Public Property UseDefaultValue As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptKeywordOptions
        Inherits PromptOptions
        Public Property AllowNone As Boolean
        Public Property AllowArbitraryInput As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public MustInherit Class PromptNumericalOptions
        Inherits PromptOptions
        Public Property AllowNone As Boolean
        Public Property AllowZero As Boolean = True
        Public Property AllowNegative As Boolean = True
        Public Property AllowArbitraryInput As Boolean
        Public Property UseDefaultValue As Boolean
        Protected Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptDoubleOptions
        Inherits PromptNumericalOptions
        Public Property DefaultValue As Double
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptIntegerOptions
        Inherits PromptNumericalOptions
        Public Property DefaultValue As Integer
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptDistanceOptions
        Inherits PromptNumericalOptions
        Public Property DefaultValue As Double
        Public Property BasePoint As Point3d
        Public Property UseBasePoint As Boolean
        Public Property UseDashedLine As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptAngleOptions
        Inherits PromptOptions
        Public Property AllowNone As Boolean
        Public Property AllowZero As Boolean = True
        Public Property DefaultValue As Double
        Public Property UseDefaultValue As Boolean
        Public Property BasePoint As Point3d
        Public Property UseBasePoint As Boolean
        Public Property UseDashedLine As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptPointOptions
        Inherits PromptOptions
        Public Property AllowNone As Boolean
        Public Property AllowArbitraryInput As Boolean
        Public Property BasePoint As Point3d
        Public Property UseBasePoint As Boolean
        Public Property UseDashedLine As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptCornerOptions
        Inherits PromptOptions
        Public Property AllowNone As Boolean
        Public Property BasePoint As Point3d
        Public Property UseDashedLine As Boolean
        Public Sub New(message As String, basePoint As Point3d)
            MyBase.New(message)
            Me.BasePoint = basePoint
        End Sub
    End Class

    Public Class PromptSelectionOptions
        Inherits PromptOptions
        Public Property MessageForAdding As String = "Select objects: "
        Public Property MessageForRemoval As String = "Remove objects: "
        ''' <summary>
        ''' The stub's Editor does not read SinglePickInSpace, AllowDuplicates or
        ''' RejectObjectsOnLockedLayers, and it never shows MessageForRemoval.
        ''' </summary>
        Public Property SinglePickInSpace As Boolean
        Public Property AllowDuplicates As Boolean
        Public Property RejectObjectsOnLockedLayers As Boolean
        Public Sub New()
            MyBase.New("")
        End Sub
    End Class

    Public Class PromptEntityOptions
        Inherits PromptOptions
        Public Property AllowNone As Boolean
        ''' <summary>
        ''' This stub's GetEntity does not check AllowObjectOnLockedLayer, so objects on locked
        ''' layers are accepted, unlike AutoCAD, which rejects them unless this is set.
        ''' </summary>
        Public Property AllowObjectOnLockedLayer As Boolean
        Friend ReadOnly pAllowed As New List(Of KeyValuePair(Of Type, Boolean))
        Friend pRejectMessage As String = "Invalid selection."
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub SetRejectMessage(message As String)
            pRejectMessage = message
        End Sub
        ''' <summary>
        ''' There is no check that SetRejectMessage was called first. AutoCAD throws in that case.
        ''' </summary>
        Public Sub AddAllowedClass(type As Type, match As Boolean)
            pAllowed.Add(New KeyValuePair(Of Type, Boolean)(type, match))
        End Sub
        Friend Function Allows(t As Type) As Boolean
            If pAllowed.Count = 0 Then Return True
            Return pAllowed.Any(Function(kv) If(kv.Value, kv.Key Is t, kv.Key.IsAssignableFrom(t)))
        End Function
    End Class

    Public Class PromptNestedEntityOptions
        Inherits PromptOptions
        Public Property AllowNone As Boolean
        Public Property NonInteractivePickPoint As Point3d
        Public Property UseNonInteractivePickPoint As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String
        Friend Sub New(status As PromptStatus, stringResult As String)
            Me.Status = status
            Me.StringResult = stringResult
        End Sub
        Public Overrides Function ToString() As String
            Return "(" & Status.ToString() & "," & StringResult & ")"
        End Function
    End Class

    Public Class PromptPointResult
        Inherits PromptResult
        Public ReadOnly Property Value As Point3d
        Friend Sub New(status As PromptStatus, stringResult As String, value As Point3d)
            MyBase.New(status, stringResult)
            Me.Value = value
        End Sub
    End Class

    Public Class PromptDoubleResult
        Inherits PromptResult
        Public ReadOnly Property Value As Double
        Friend Sub New(status As PromptStatus, stringResult As String, value As Double)
            MyBase.New(status, stringResult)
            Me.Value = value
        End Sub
    End Class

    Public Class PromptIntegerResult
        Inherits PromptResult
        Public ReadOnly Property Value As Integer
        Friend Sub New(status As PromptStatus, stringResult As String, value As Integer)
            MyBase.New(status, stringResult)
            Me.Value = value
        End Sub
    End Class

    Public Class PromptSelectionResult
        Inherits PromptResult
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(status As PromptStatus, value As SelectionSet)
            MyBase.New(status, "")
            Me.Value = value
        End Sub
    End Class

    Public Class PromptEntityResult
        Inherits PromptResult
        Public ReadOnly Property ObjectId As ObjectId
        Public ReadOnly Property PickedPoint As Point3d
        Friend Sub New(status As PromptStatus, stringResult As String, id As ObjectId, picked As Point3d)
            MyBase.New(status, stringResult)
            ObjectId = id
            PickedPoint = picked
        End Sub
    End Class

    ''' <summary>
    ''' This result offers no GetContainers, unlike AutoCAD's result, which lists the block
    ''' references that the picked entity lies inside.
    ''' </summary>
    Public Class PromptNestedEntityResult
        Inherits PromptEntityResult
        Public ReadOnly Property Transform As Matrix3d
        Friend Sub New(status As PromptStatus, stringResult As String, id As ObjectId, picked As Point3d, transform As Matrix3d)
            MyBase.New(status, stringResult, id, picked)
            Me.Transform = transform
        End Sub
    End Class

End Namespace
