''' <summary>
''' Routes log messages to a list of logger objects, each deriving from ISellatorLogger. The module
''' constructor creates an active MemoryLogger, registers it in LoggerList and exposes it through
''' MemoryLog. Log passes each call to every active logger. MemoryLogger keeps a bounded,
''' lock-guarded queue of SellatorLogObject entries that callers read back as formatted strings,
''' filtered by severity and optionally by category.
''' </summary>
Public Module CentralLog

    Private LoggerList As New List(Of ISellatorLogger)
    Private interalLogger As FileLogger
    Public MemoryLog As MemoryLogger


    ''' <summary>
    ''' The module constructor runs once, before the module's first use, so the memory logger is
    ''' registered and MemoryLog is set before any Log call.
    ''' </summary>
    Sub New()

        Dim i As New MemoryLogger
        i.isActive = True
        MemoryLog = i

        LoggerList.Add(i)

    End Sub


#Region "Classes"
    Public Class SellatorLogObject
        Public Severity As eSeverity
        Public Category As eCategory
        Public Message As String
        Public logTime As DateTime

        Public Sub New(severity As eSeverity, category As eCategory, message As String)
            Me.Severity = severity
            Me.Category = category
            Me.Message = message
            logTime = Date.Now
        End Sub

        Public Overrides Function ToString() As String
            ' The output is the short date and long time, two spaces, the severity name, a tab,
            ' the category name, two spaces, then the message.
            Return String.Format("{0}  {1}{2}{3}  {4}", logTime.ToShortDateString & " " & logTime.ToLongTimeString, Severity, vbTab, Category, Message)
        End Function

    End Class

    Public MustInherit Class ISellatorLogger

        Public isActive As Boolean
        Public minimumSeverity As eSeverity
        Public ToIgnoreCategories As List(Of eCategory)
        Public LoggerName As String

        Public MustOverride Sub Log(Severity As eSeverity, Category As eCategory, Message As String)

    End Class
#End Region
#Region "Save to file"
    Public Class FileLogger
        Inherits ISellatorLogger

        Sub New()
            LoggerName = "FileLogger"
        End Sub


        Public Overrides Sub Log(Severity As eSeverity, Category As eCategory, Message As String)
            Throw New NotImplementedException()
        End Sub


    End Class
#End Region
#Region "Save to memory"
    Public Class MemoryLogger
        Inherits ISellatorLogger

        ''' <summary>
        ''' The initial capacity of 1200 only pre-sizes the queue; MaxEntries is what limits its
        ''' length.
        ''' </summary>
        Private ReadOnly MemoryQueue As New Queue(Of SellatorLogObject)(1200)
        Private MaxEntries As Integer = 1000

        Private myLock As New Object

        Sub New()
            LoggerName = "MemoryLogger"
        End Sub

        Public Overrides Sub Log(Severity As eSeverity, Category As eCategory, Message As String)
            SyncLock myLock
                ' The check runs before the enqueue, so the queue peaks at MaxEntries + 1. At 1000
                ' entries nothing is removed and the count becomes 1001. At 1001 the oldest entry
                ' is dropped and the count stays at 1001.
                If MemoryQueue.Count > MaxEntries Then MemoryQueue.Dequeue()
                MemoryQueue.Enqueue(New SellatorLogObject(Severity, Category, Message))
            End SyncLock
        End Sub

        Public Function GetAllLogs(MinimumSeverityToShow As eSeverity) As List(Of String)
            ' Readers take the same lock as Log, so the queue cannot change while it is being
            ' enumerated.
            SyncLock myLock
                Dim ret As New List(Of String)
                For Each element In MemoryQueue
                    ' Enum order is Low < Medium < High < Fatal, so passing Low returns every
                    ' entry and Fatal returns only fatal ones.
                    If element.Severity >= MinimumSeverityToShow Then
                        ret.Add(element.ToString)
                    End If
                Next
                Return ret
            End SyncLock
        End Function

        Public Function GetSpecificLogs(MinimumSeverityToShow As eSeverity, SpecialCategory As eCategory) As List(Of String)
            ' All matches every category, so this case goes to GetAllLogs rather than filtering on
            ' Category.
            If SpecialCategory = eCategory.All Then Return GetAllLogs(MinimumSeverityToShow)
            SyncLock myLock
                Dim ret As New List(Of String)
                For Each element In MemoryQueue
                    If element.Severity >= MinimumSeverityToShow And SpecialCategory = element.Category Then
                        ret.Add(element.ToString)
                    End If
                Next
                Return ret
            End SyncLock
        End Function

    End Class
#End Region
#Region "Debug logger"

    Private Class DebugLogger
        Inherits ISellatorLogger

        Sub New()
            LoggerName = "DebugLogger"
        End Sub


        Public Overrides Sub Log(Severity As eSeverity, Category As eCategory, Message As String)
            Throw New NotImplementedException()
        End Sub


    End Class
#End Region

    Public Sub Log(Severity As eSeverity, Category As eCategory, Message As String)
        ' Only isActive is checked here; each logger decides for itself what to do with the
        ' message.
        For Each element As ISellatorLogger In LoggerList
            If element.isActive = True Then element.Log(Severity, Category, Message)
        Next
    End Sub

    Public Enum eSeverity
        Low
        Medium
        High
        Fatal
    End Enum

    Public Enum eCategory
        All
        Operation
        Hardware
        ExternalInterface
        Tools
        Maintenance
    End Enum

End Module
