Imports System.IO
Imports System.Text.Json

''' <summary>
''' Members take Uid strings, which per HasUids may be unique IDs or indexes.
''' </summary>
Public Interface IMailPort

    ' Properties.
    ReadOnly Property Name As String
    ReadOnly Property IsConfigured As Boolean
    ReadOnly Property CanDelete As Boolean

    ' Functions.
    ' Indicates whether the protocol uses unique IDs over indexes.
    Function HasUids() As Boolean

    ' Returns a disposable session.
    Function Session() As IDisposable

    Function Listing() As List(Of String)

    Function Uids() As HashSet(Of String)
    Function HostCount() As Integer

    Function Identify(Uid As String) As MailSummary

    Function Mark(Uid As String) As Boolean

    Sub Abandon()

    ''' <summary>
    ''' Known is passed so the port receives the Uids the caller already holds.
    ''' </summary>
    Function Summaries(Known As ICollection(Of String)) As List(Of MailSummary)

    ' Number of messages the last Summaries() pass couldn't read or parse. Tells
    ' caller the numbers are firm; "nothing new" can be
    ' distinguished from "nothing read".
    ReadOnly Property Unreadable As Integer

    Function Collect(Uid As String, Into As Stream) As Long

    ''' <summary>
    ''' Takes a batch of Uids and returns one DeleteReport for the batch.
    ''' </summary>
    Function Remove(Uids As IEnumerable(Of String)) As DeleteReport


End Interface
