' Stand-in for the CAD host (AutoCAD .NET API): Autodesk.AutoCAD.Runtime (command attribute, extension application, host exception. Not the real product.
Namespace Autodesk.AutoCAD.Runtime

    ''' <summary>
    ''' The host's CommandFlags has further members, such as NoTileMode, DocReadLock and
    ''' NoUndoMarker, that this stub does not define.
    ''' </summary>
    <Flags>
    Public Enum CommandFlags
        Modal = 0
        Transparent = 1
        UsePickSet = 2
        Redraw = 4
        NoPaperSpace = 64
        InProgress = 1024
        NoMultiple = 16384
        NoInternalLock = 131072
        DocExclusiveLock = 1048576
        Session = 2097152
        Interruptible = 4194304
        NoHistory = 8388608
        NoBlockEditor = 33554432
    End Enum

    ''' <summary>Marks a method as a command of the host's command line.</summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Partial Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property GroupName As String
        Public ReadOnly Property LocalizedNameId As String
        Public ReadOnly Property Flags As CommandFlags

        Public Sub New(globalName As String)
            Me.New(Nothing, globalName, Nothing, CommandFlags.Modal)
        End Sub
        Public Sub New(globalName As String, flags As CommandFlags)
            Me.New(Nothing, globalName, Nothing, flags)
        End Sub
        Public Sub New(groupName As String, globalName As String, flags As CommandFlags)
            Me.New(groupName, globalName, Nothing, flags)
        End Sub
        Public Sub New(groupName As String, globalName As String, localizedNameId As String, flags As CommandFlags)
            Me.GroupName = groupName
            Me.GlobalName = globalName
            Me.LocalizedNameId = localizedNameId
            Me.Flags = flags
        End Sub
    End Class

    ''' <summary>Loaded applications implement it; the host calls Initialize after loading and Terminate at the end.</summary>
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    ''' <summary>
    ''' Only a few of the host's many ErrorStatus members are defined in this stub.
    ''' </summary>
    Public Enum ErrorStatus
        OK = 0
        NotImplementedYet = 3
        InvalidInput = 5
        InvalidIndex = 7
        KeyNotFound = 33
        NullObjectId = 52
        WasErased = 84
        DuplicateRecordName = 155
        InvalidExtents = 180
        InvalidDwgVersion = 182
        DwgNeedsRecovery = 183
        NotInDatabase = 100
        AlreadyInDb = 101
        UnknownHandle = 105
        FileNotFound = 240
        NotApplicable = 272
        DegenerateGeometry = 281
        NoActiveTransactions = 412
    End Enum

    ''' <summary>The host's own exception, carrying an ErrorStatus.</summary>
    Partial Public Class Exception
        Inherits System.Exception
        Public ReadOnly Property ErrorStatus As ErrorStatus
        Public Sub New(status As ErrorStatus)
            MyBase.New("e" & status.ToString())
            ErrorStatus = status
        End Sub
        Public Sub New(status As ErrorStatus, message As String)
            MyBase.New(message)
            ErrorStatus = status
        End Sub
    End Class

End Namespace
