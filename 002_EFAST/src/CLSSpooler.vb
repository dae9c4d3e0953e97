Imports System.Collections.Specialized
Imports System.Runtime.InteropServices

''' <summary>
''' <B>ThreadWrapperClass</B> is a base class of which other classes are derived.
''' It is used to run the Thread.
''' </summary>
''' <remarks>
''' Instead of implementing a Run method in each derived class, each derived class
''' implements the DoTheThreadWork method of this base class.
''' </remarks>
Public MustInherit Class ThreadWrapperClass

    ''' <summary>
    ''' The Queue of PrintJobs - a shared member!
    ''' </summary>
    ''' <remarks>
    ''' Make it protected - child classes have access 
    ''' </remarks>
    Protected Shared myPrintJobQueue As New Queue(100, 1.5)

    ''' <summary>
    ''' The thread used to run the code of this instance
    ''' </summary>
    ''' <remarks>
    ''' Public ReadOnly!
    ''' </remarks>
    Public ReadOnly TheThread As Threading.Thread

    Private myIAmDone As Boolean

    ''' <summary>
    ''' The work this thread is going to perform
    ''' </summary>
    Protected MustOverride Sub DoTheThreadWork()

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Protected Sub New()

        ' The thread is created here but not started. StartTheThread may be called only once,
        ' because Thread.Start throws on a second call.
        TheThread = New Threading.Thread(AddressOf RunThread)

    End Sub
    ''' <summary>
    ''' Read-only boolean value
    ''' </summary>
    Public ReadOnly Property TheIAmDone() As Boolean
        Get
            Return myIAmDone
        End Get
        'Readonly' - no set{}
    End Property
    ''' <summary>
    ''' This is the function the thread runs
    ''' </summary>
    Private Sub RunThread()

        'Set the 'Busy' flag
        myIAmDone = False

        'do your work
        DoTheThreadWork()

        'Reset the 'Busy' flag
        myIAmDone = True

    End Sub
    ''' <summary>
    ''' Start the thread
    ''' </summary>
    ''' <remarks>
    ''' 'Virtual' means it can be overriden in the child class
    ''' </remarks>
    Public Overridable Sub StartTheThread()

        TheThread.Start()

    End Sub
End Class
#Region "header comment"
' Module:           PrintSpooler.cls
' Type:             VB Class Module
' Purpose:          Provide the interface and encapsulation for the PrintSpooler
'                   activeX server. Server thread is provided.
#End Region
''' <summary>
''' Manages the resources of the application.
''' </summary>
Friend NotInheritable Class SpoolerResourceManager

    Private Shared myCount As Integer = 0

    ''' <summary>
    ''' A name of Nothing returns Nothing and uses up no number. Otherwise numbers are handed out in
    ''' call order starting at 0, shared across all names.
    ''' </summary>
    Friend Shared Function GetResourceManager(ByVal aName As String) As SpoolerResource

        If aName Is Nothing Then
            Debug.Assert(False)
            Return Nothing
        Else
            Dim aResource As New SpoolerResource(aName, myCount)
            myCount += 1
            Return aResource
        End If

    End Function

End Class

''' <summary>
''' Identifies a resource used by the application.
''' </summary>
<Microsoft.VisualBasic.ComClassAttribute("D69AF02A-7CD7-4772-9E49-0E3519C8D92C", "9ED74A82-D54C-4032-A582-40F167CD7839", "F45EA4A5-833A-4f44-9EF0-47269D462252")> _
Public NotInheritable Class SpoolerResource

    Public Const ClassId As String = "D69AF02A-7CD7-4772-9E49-0E3519C8D92C"
    Public Const InterfaceId As String = "9ED74A82-D54C-4032-A582-40F167CD7839"
    Public Const EventsId As String = "F45EA4A5-833A-4f44-9EF0-47269D462252"

    Public Sub New()

    End Sub

    Private myNumber As Integer
    Private myName As String

    Public Sub New(ByVal aName As String, ByVal aNumber As Integer)

        Debug.Assert(aName IsNot Nothing)

        myName = aName
        myNumber = aNumber

    End Sub

    ''' <summary>
    ''' Uniquely identifies a resource.
    ''' </summary>
    Public ReadOnly Property TheNumber() As Integer
        Get
            Return myNumber
        End Get
    End Property

    ''' <summary>
    ''' Identifies what kind of resource is being managed.
    ''' </summary>
    Public ReadOnly Property TheName() As String
        Get
            Return myName
        End Get
    End Property

End Class

Partial Public Class Schedules
    Inherits NameObjectCollectionBase
    Implements System.IDisposable, System.Collections.IList

    Private _intNewIndex As Integer

    Private _Parent As Object
    Public ReadOnly Property Parent() As Object
        Get
            Return _Parent
        End Get
    End Property

    Public Sub New(ByVal parentObj As Object)
        _Parent = parentObj
    End Sub
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Drops the parent reference and all entries.
        _Parent = Nothing
        BaseClear()
    End Sub

    Public Overloads Sub Remove(ByVal key As String)
        BaseRemove(key)
    End Sub

    Public Overloads Sub Remove(ByVal index As Integer)
        BaseRemoveAt(index)
    End Sub

    Public Overloads Sub Clear()
        BaseClear()
    End Sub

    Public Overloads Function GetEnumerator() As IEnumerator
        Return MyBase.BaseGetAllValues.GetEnumerator
    End Function

    Public Function KeyExists(ByVal Key As String) As Boolean
        ' A key stored with a Nothing value reads as absent.
        Return Not (BaseGet(Key) Is Nothing)
    End Function

    Public Overloads Property IsReadOnly() As Boolean 'Call base class property
        Get
            Return MyBase.IsReadOnly
        End Get
        Set(ByVal Value As Boolean)
            MyBase.IsReadOnly = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing, another type or an object not stored all fall through and return False.
    ''' </summary>
    Public Overloads Function Contains(ByVal value As Object) As Boolean

        'make sure value falls into the criteria of this collection's ISValidType function
        'ISValidType validates the value based on whatever criteria are coded into it
        If (Not (value) Is Nothing) Then
            If Me.IndexOf(value) <> -1 Then Return True
        End If
    End Function


    Public Overloads Function IndexOf(ByVal value As Object) As Integer

        Dim intIndex As Integer = -1
        Try
            ' ISValidType throws on Nothing or a non-Schedule. The Catch turns both into -1.
            If ISValidType(value) Then
                For i As Integer = 0 To BaseGetAllValues.Length - 1
                    ' Matches by reference, not by equal contents. If the same object is stored
                    ' twice, the last position wins.
                    If BaseGetAllValues()(i) Is value Then
                        intIndex = i
                    End If
                Next
            End If
        Catch ex As Exception
            intIndex = -1
        End Try
        Return intIndex
    End Function


    ' Explicit interface member declarations necessary
    ' in order not to miss overloaded methods of the
    ' IList interface.

    Private Function IList_Add(ByVal value As Object) As Integer _
 Implements IList.Add
        ' ISValidType throws rather than returning False, so invalid values raise
        ' ArgumentNullException or ArgumentException here.
        If ISValidType(value) Then
            Return Add(GetStrongType(value))
        End If
    End Function

    Private Function IList_Contains(ByVal value As Object) As Boolean _
     Implements IList.Contains
        ' Invalid values are reported as not contained rather than thrown.
        Try
            If ISValidType(value) Then
                Return Contains(GetStrongType(value))
            End If

        Catch
            Return False
        End Try
    End Function

    Private Function IList_IndexOf(ByVal value As Object) As Integer _
     Implements IList.IndexOf
        Try
            If ISValidType(value) Then
                Return Me.IndexOf(GetStrongType(value))
            End If

        Catch
            Return -1
        End Try
    End Function

    Private Property IList_Item(ByVal index As Integer) As Object _
     Implements IList.Item
        Get
            Return Me.Item(index)

        End Get
        Set(ByVal value As Object)
            If ISValidType(value) Then
                Me.Item(index) = GetStrongType(value)
            End If
        End Set
    End Property

    Private Sub IList_Clear() Implements IList.Clear
        Call Clear()
    End Sub

    Private Sub IList_Insert(ByVal index As Integer, ByVal value As Object) _
     Implements IList.Insert
        If ISValidType(value) Then
            ' The index argument is not used. The value goes through Add, which gives it its Key,
            ' its Parent and the occurrence numbering.
            Add(GetStrongType(value))
        End If
    End Sub
    Private ReadOnly Property IList_isFixedSize() As Boolean Implements IList.IsFixedSize
        Get
            ' BaseGetAllValues returns an array, and arrays always report a fixed size, so this is
            ' always True.
            Return Me.BaseGetAllValues.IsFixedSize
        End Get
    End Property

    Private ReadOnly Property IList_IsReadOnly() As Boolean Implements IList.IsReadOnly
        Get
            Return Me.IsReadOnly
        End Get
    End Property

    Private Sub IList_Remove(ByVal value As Object) Implements IList.Remove
        If ISValidType(value) Then
            Dim Index As Integer = IndexOf(value)
            If Index <> -1 Then
                _RemoveAt(Index)
            End If
        End If
    End Sub
    Private Sub IList_RemoveAt(ByVal index As Integer) _
     Implements IList.RemoveAt
        _RemoveAt(index)
    End Sub
    Private Sub _RemoveAt(ByVal index As Integer)
        MyBase.BaseRemoveAt(index)
    End Sub

    Public Overloads Function Add(ByVal value As Schedule) As Integer
        ' Parent is assigned before the duplicate check, so a Schedule that is rejected still has
        ' its Parent changed.
        value.Parent = Me.Parent

        If (BaseGet(value.Key) Is Nothing) Then
            Dim lngSchOccur, lngPageOccur As Long
            ' Page 1 opens a new occurrence of the schedule for this FormID; any other page joins
            ' the highest occurrence so far, or occurrence 1 if none exists. PageNumber must
            ' convert to a number, or CDbl throws before anything is added. Example: adding form 5
            ' pages "1", "2", "2", "1" to an empty collection gives schedule occurrences 1, 1, 1,
            ' 2.
            If CDbl(value.PageNumber) = 1 Then
                lngSchOccur = Me.GetMaxSchOccur(value.FormID) + 1
            Else
                lngSchOccur = Me.GetMaxSchOccur(value.FormID)
                If lngSchOccur = 0 Then lngSchOccur = 1
            End If
            value.Schedule_Occurrence = lngSchOccur
            ' Page occurrence counts repeats of the same page within one schedule occurrence. In
            ' the example above the two "2" pages get page occurrences 1 and 2, and the second "1"
            ' page gets 1 because it starts schedule occurrence 2.
            lngPageOccur = GetMaxPageOccur(value.FormID, lngSchOccur, value.PageNumber) + 1
            value.Page_Occurrence = lngPageOccur
            ' The stored key joins FormID, a dash, PageNumber and the count before the add, with
            ' no separator after the page. Example: FormID 5, page "2", three items already
            ' present gives "5-23". The Schedule keeps it as its Key, so adding it again is caught.
            value._Key = value.FormID.ToString & "-" & value.PageNumber.ToString & Me.Count.ToString
            BaseAdd(value.Key, value)
            ' NewIndex holds the position of the item just added, which is the last position.
            _intNewIndex = Me.Count - 1
            Return _intNewIndex
        Else
            Throw New ArgumentException("The Key you are attempting to insert already exists in this collection")
        End If
    End Function
    Public Default Property Item(ByVal index As Integer) As Schedule
        Get
            Try
                ' An index out of range returns Nothing instead of throwing.
                Return GetStrongType(BaseGet(index))
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Schedule)
            Try
                BaseSet(index, Value)
            Catch ex As Exception
                ' The setter replaces any failure with a general Exception that names the index.
                Throw New Exception("The index " & index & " is invalid in the current collection!")
            End Try
        End Set
    End Property

    Private Function ISValidType(ByVal value As Object) As Boolean
        If (value Is Nothing) Then
            Throw New ArgumentNullException("value", _
                              "Collection does not accept null members")
        ElseIf Not (TypeOf value Is Schedule) Then
            Throw New ArgumentException( _
               "Collection member must be of type Schedule", "value")
        Else
            Return True
        End If
    End Function

    Private Function GetStrongType(ByVal value As Object) As Schedule
        Return CType(value, Schedule)
    End Function

    Public ReadOnly Property NewIndex() As Integer
        Get
            Return _intNewIndex
        End Get
    End Property

    Private Function GetMaxSchOccur(ByVal intFormID As Integer) As Long
        Dim intMax As Long = 0
        For i As Long = 0 To Me.Count - 1
            If Me.Item(i).FormID = intFormID AndAlso Me.Item(i).Schedule_Occurrence > intMax Then
                intMax = Me.Item(CInt(i)).Schedule_Occurrence
            End If
        Next i
        Return intMax
    End Function
    Private Function GetMaxPageOccur(ByVal intFormID As Integer, ByVal lngSchOccur As Long, ByVal strPageNum As String) As Long
        Dim intMax As Long = 0
        For i As Long = 0 To Me.Count - 1
            ' PageNumber is compared as text, so "2" and "02" count as different pages.
            If Me.Item(i).FormID = intFormID And Me.Item(i).Schedule_Occurrence = lngSchOccur AndAlso Me.Item(i).PageNumber = strPageNum AndAlso Me.Item(i).Page_Occurrence > intMax Then
                intMax = Me.Item(CInt(i)).Page_Occurrence
            End If
        Next i
        Return intMax

    End Function

End Class

#Region "Header comment"
' Module:           CLScheduleColl.cls
' Type:             VB Class Module
' Purpose:          Schedule objects stored in this collection.  This is
'                   populated during the initial setup and offers the picklist
'                   for the user to select the Printing Options a particular
'                   section of a Schedule will have.  I.e. Schedule 1B page 3
'                   will have a text box that the user can enter a value wiether
'                   1B will be included in a calculation.
' Modifications:    added check to see if the key already exists in
'                   the collection, if it does it is not added.
#End Region
#Region "Header comment"
' Module:           CLSchedule.cls
' Type:             VB Class Module
' Purpose:          Schedule class used in CLScheduleColl.cls.  Provides structure 
'                   of this collection.
#End Region
''' <summary>
''' Schedule_Occurrence and Page_Occurrence stay 0 until Schedules.Add sets them.
''' </summary>
Public Class Schedule
    Private mvarFormID As Integer
    Private mvarPageNumber As String
    Private mvarPage_Occurance As Long
    Private mvarSchedule_Occurance As Long
    Public Property Schedule_Occurrence() As Long
        Get
            Schedule_Occurrence = mvarSchedule_Occurance
        End Get
        Set(ByVal Value As Long)
            mvarSchedule_Occurance = Value
        End Set
    End Property
    Public Property Page_Occurrence() As Long
        Get
            Page_Occurrence = mvarPage_Occurance
        End Get
        Set(ByVal Value As Long)
            mvarPage_Occurance = Value
        End Set
    End Property
    Public Property PageNumber() As String
        Get
            PageNumber = mvarPageNumber
        End Get
        Set(ByVal Value As String)
            mvarPageNumber = Value
        End Set
    End Property
    Public Property FormID() As Integer
        Get
            FormID = mvarFormID
        End Get
        Set(ByVal Value As Integer)
            mvarFormID = Value
        End Set
    End Property
    Friend _Key As String
    Public Function Key() As String
        Return _Key
    End Function

    Private _Parent As Object
    Public Property Parent() As Object
        Get
            Return _Parent
        End Get
        Set(ByVal Value As Object)
            _Parent = Value
        End Set
    End Property


    Public Sub New(ByVal NewFormID As Integer, ByVal NewPageNumber As String)
        MyBase.New()
        mvarFormID = NewFormID
        mvarPageNumber = NewPageNumber
    End Sub
End Class

''' <summary>
''' Implements the Client/Server - Print Spooler interface.
''' </summary>
<Microsoft.VisualBasic.ComClassAttribute("9914565D-2BB8-4509-8C20-E951AA223C45", "287E65F6-534F-45ed-B14C-1740FD9BD02A", "BA52AE30-0A8A-4957-9C66-8006B761600D")> _
Public NotInheritable Class PrintSpooler
    Inherits ThreadWrapperClass

    Public Const ClassId As String = "9914565D-2BB8-4509-8C20-E951AA223C45"
    Public Const InterfaceId As String = "287E65F6-534F-45ed-B14C-1740FD9BD02A"
    Public Const EventsId As String = "BA52AE30-0A8A-4957-9C66-8006B761600D"

    Private myActivePrintJob As PrintJob

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Adds a PrintJob to the print spooler Q.
    ''' </summary>
    ''' <param name="anEFASTPrint2005">The EFASTPrint2005 object containing a completed form ready to 
    ''' be printed.</param>
    ''' <returns>The JobNumber if the print job was successfully added; otherwise, 0</returns>
    public Shared Function AddPrintJobToSpooler(ByVal anEFASTPrint2005 As EFASTPrint2005, ByVal CompressImage As Boolean) As Integer

        Dim aPrintJob As New PrintJob(anEFASTPrint2005, CompressImage)
        AddPrintJob(aPrintJob)
        ' The returned number is read from the EFASTPrint2005 object, not assigned by the queue.
        Return anEFASTPrint2005.ThePrintJobNumber

    End Function

    ''' <summary>
    ''' Adds a PrintJob to the print spooler Q.
    ''' </summary>
    ''' <param name="anEFASTPrint2005">The EFASTPrint2005 object containing a completed form ready to 
    ''' be printed.</param>
    ''' <returns>The JobNumber if the print job was successfully added; otherwise, 0</returns>
    Public Function AddPrintJobToSpooler_(ByVal anEFASTPrint2005 As EFASTPrint2005, ByVal CompressImage As Boolean) As Integer

        Return AddPrintJobToSpooler(anEFASTPrint2005, CompressImage)

    End Function

    ''' <summary>
    ''' The procedure doing the printing process 
    ''' </summary>
    ''' <remarks>
    ''' This is a while-loop procedure.
    ''' </remarks>
    Protected Overrides Sub DoTheThreadWork()

        ' This loop never exits, so TheIAmDone never becomes True for a PrintSpooler.
        While (True)

            If GetAPrintJob() Then

                Debug.Assert(Not myActivePrintJob Is Nothing)

                'Found a print job to work with.
                If Not myActivePrintJob.TheIsCancelled Then
                    ' A job is printed only after its EFASTPrint2005 object reports it released,
                    ' polled every 10 ms. The whole spooler thread waits here meanwhile, so jobs
                    ' behind it in the queue are delayed.
                    While (Not myActivePrintJob.TheEFASTPrint2005.ThePrintJobIsReleased)
                        System.Threading.Thread.Sleep(10)
                    End While

                    PrintFiling(myActivePrintJob.TheJobNumber, myActivePrintJob.TheName, myActivePrintJob.TheCompressImage)
                End If
            End If

            ' After examining the queue and/or printing a job, a thread should yield this slice of time.
            Threading.Thread.Sleep(200)

        End While

    End Sub

    ''' <summary>
    ''' Performs the printing activity for the PrintJob.
    ''' </summary>
    ''' <returns>True if the Print was successful; otherwise, False.</returns>
    Private Function PrintFiling(ByVal theJobNumber As Integer, ByVal thePrintJobName As String, ByVal CompressImage As Boolean) As Boolean

        ' Any exception from the print calls makes this return False instead of ending the spooler
        ' thread.
        Try
            Select Case myActivePrintJob.TheEFASTPrint2005.ThePrintJobType

                Case EFASTPrint2005.ePrintJobType.InValidPrintJobType

                    myActivePrintJob.TheEFASTPrint2005.RaiseProcessStatusEvent(CStr(theJobNumber), thePrintJobName, _
                                "Invalid print job type", Now.ToString, EFASTPrint2005.ePrintJobOutcome.UnableToPrintFiling)

                Case EFASTPrint2005.ePrintJobType.PrintOnly

                    myActivePrintJob.TheEFASTPrint2005.PrintFiling(False, theJobNumber, thePrintJobName, CompressImage)


                Case EFASTPrint2005.ePrintJobType.PrintWithOptions

                    myActivePrintJob.TheEFASTPrint2005.ProcessFiling(myActivePrintJob.TheCompressImage, theJobNumber, thePrintJobName, myActivePrintJob.TheEFASTPrint2005.ThePrintWithOptionsJobTypePrintImages, myActivePrintJob.TheEFASTPrint2005.TheELFOption, myActivePrintJob.TheEFASTPrint2005.ThePrintWithOptionsJobTypeSaveImages)

                Case EFASTPrint2005.ePrintJobType.CreateElfJobType

                    myActivePrintJob.TheEFASTPrint2005.CreateELF(theJobNumber, myActivePrintJob.TheEFASTPrint2005.TheAppendELF)

                Case Else

                    myActivePrintJob.TheEFASTPrint2005.RaiseProcessStatusEvent(CStr(theJobNumber), thePrintJobName, _
                               "Unknown print job type", Now.ToString, EFASTPrint2005.ePrintJobOutcome.UnableToPrintFiling)

            End Select
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Adds a PrintJob to the print spooler Q.
    ''' </summary>
    ''' <param name="aPrintJob">The PrintJob to Q.</param>
    ''' <remarks>
    ''' IsShared means the caller does not create an instance of this class.
    ''' ('shared' means PrintSpooler, not PrintJob.)
    ''' </remarks>
    Private Shared Sub AddPrintJob(ByVal aPrintJob As PrintJob)

        If aPrintJob Is Nothing Then
            Debug.Assert(False)
            Return
        End If

        SyncLock myPrintJobQueue.SyncRoot

            ' The in-queue event is raised while the lock is held, so the spooler thread cannot
            ' dequeue this job until the handlers return. Handlers on this thread can re-enter the
            ' lock; other threads wait.
            myPrintJobQueue.Enqueue(aPrintJob)
            aPrintJob.TheEFASTPrint2005.RaisePrintJobInQueueEvent(aPrintJob.TheJobNumber, aPrintJob.TheName)

        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns the current PrintJob in the print spooler Q.
    ''' </summary>
    ''' <returns>True, if there is a PrintJob in the Q; otherwise, False.</returns>
    ''' <remarks>
    ''' The next PrintJob in the queue is removed from the head of the queue.
    ''' </remarks>
    Private Function GetAPrintJob() As Boolean

        SyncLock myPrintJobQueue.SyncRoot

            If myPrintJobQueue.Count = 0 Then
                Return False
            End If

            ' On an empty queue myActivePrintJob keeps its previous value; callers must check the
            ' return value first.
            myActivePrintJob = CType(myPrintJobQueue.Dequeue, PrintJob)
            Return True

        End SyncLock

    End Function

    ''' <summary>
    ''' Cancels a list of PrintJobs.
    ''' </summary>
    ''' <param name="jobNumbersToCancel">The JobNumbers of the PrintJobs to cancel.</param>
    ''' <returns>An array of the JobNumbers that were cancelled</returns>
    ''' <remarks>
    ''' The function only cancels those PrintJobs that are still in the Q.
    ''' </remarks>
    Public Function CancelPrintJobs_(ByVal jobNumbersToCancel() As Integer) As Integer()

        Return CancelPrintJobs(jobNumbersToCancel)

    End Function

    ''' <summary>
    ''' Cancels a list of PrintJobs.
    ''' </summary>
    ''' <param name="jobNumbersToCancel">The JobNumbers of the PrintJobs to cancel.</param>
    ''' <returns>An array of the JobNumbers that were cancelled.</returns>
    ''' <remarks>
    ''' The function only cancels those PrintJobs that are still in the Q.
    ''' </remarks>
    Public Shared Function CancelPrintJobs(ByVal jobNumbersToCancel() As Integer) As Integer()

        ' Nothing and an empty array both return Nothing, not an empty array.
        If jobNumbersToCancel Is Nothing OrElse jobNumbersToCancel.GetLength(0) = 0 Then
            Return Nothing
        End If

        SyncLock myPrintJobQueue.SyncRoot

            Dim numCancelledJobs As Integer
            Dim cancelledJobs() As Integer

            ' For all PrintJobs to cancel...
            For Each aJobNumber As Integer In jobNumbersToCancel

                ' Find that PrintJob in the list...
                For Each aPrintJob As PrintJob In myPrintJobQueue

                    ' Only jobs still in the queue can be found here. A job already taken by the
                    ' spooler thread is not in the queue and is not reported.
                    If aPrintJob.TheJobNumber = aJobNumber Then

                        ' Set the IsCancelled flag.
                        aPrintJob.TheIsCancelled = True
                        ReDim Preserve cancelledJobs(numCancelledJobs)
                        cancelledJobs(numCancelledJobs) = aJobNumber
                        numCancelledJobs += 1
                        aPrintJob.TheEFASTPrint2005.RaiseProcessStatusEvent(CStr(aJobNumber), aPrintJob.TheName, _
                                    "User cancelled", Now().ToString, EFASTPrint2005.ePrintJobOutcome.PrintJobCancelled)

                        ' Only the first queued job with this number is cancelled.
                        Exit For

                    End If

                Next aPrintJob

            Next aJobNumber

            ' Returns Nothing when no number matched, because the array is only allocated on a
            ' match.
            Return cancelledJobs

        End SyncLock

    End Function


    ''' <summary>
    ''' Starts the PrintJob thread.
    ''' </summary>
    Public Overrides Sub StartTheThread()

        ' This behaves the same as the base method.
        TheThread.Start()

    End Sub

End Class


<Microsoft.VisualBasic.ComClassAttribute("B95B35E3-49D5-4687-B7D2-96837751F979", "546B400E-687F-4bc5-8793-AA5262513AE2", "78F0CC82-BEB8-4fde-BF90-996035B198D4")> _
Public NotInheritable Class PrintJob

    Public Const ClassId As String = "B95B35E3-49D5-4687-B7D2-96837751F979"
    Public Const InterfaceId As String = "546B400E-687F-4bc5-8793-AA5262513AE2"
    Public Const EventsId As String = "78F0CC82-BEB8-4fde-BF90-996035B198D4"


    ''' <summary>
    ''' This is a reference to the EFASTPrint2005 object containing the completed form to be printed.
    ''' </summary>
    Private myEFASTPrint2005 As EFASTPrint2005

    ''' <summary>
    ''' When a PrintJob is cancelled, myIsCancelled is set to true.
    ''' </summary>
    Private myIsCancelled As Boolean

    Private myCompressImage As Boolean

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="anEFASTPrint2005">The EFASTPrint2005 object containing the completed form to be 
    ''' printed.</param>
    Sub New(ByVal anEFASTPrint2005 As EFASTPrint2005, ByVal CompressImage As Boolean)

        Try
            ' These checks run only in debug builds. The empty Catch means construction never
            ' fails.
            Debug.Assert(Not anEFASTPrint2005 Is Nothing)
            Debug.Assert(Not anEFASTPrint2005.Pages Is Nothing)

            myCompressImage = CompressImage
            myEFASTPrint2005 = anEFASTPrint2005
            myIsCancelled = False

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Determines whether or not the PrintJob has been cancelled.
    ''' </summary>
    Public Property TheIsCancelled() As Boolean
        Get
            Return myIsCancelled
        End Get
        Set(ByVal Value As Boolean)
            myIsCancelled = Value
        End Set
    End Property

    ''' <summary>
    ''' Job number and name are read from the EFASTPrint2005 object on every call, so they follow
    ''' any later change to it.
    ''' </summary>
    Public ReadOnly Property TheJobNumber() As Integer
        Get
            Return myEFASTPrint2005.ThePrintJobNumber
        End Get
    End Property

    Public ReadOnly Property TheCompressImage() As Boolean
        Get
            Return myCompressImage
        End Get
    End Property


    Public ReadOnly Property TheName() As String
        Get
            Return myEFASTPrint2005.ThePrintJobName
        End Get
    End Property

    ''' <summary>
    ''' Sets/gets the EFASTPrint2005 object containing the completed form to be printed.
    ''' </summary>
    Public Property TheEFASTPrint2005() As EFASTPrint2005
        Get
            Return myEFASTPrint2005

        End Get
        Set(ByVal value As EFASTPrint2005)
            myEFASTPrint2005 = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the Pages collection from the EFASTPrint2005 object containing the completed form to be printed.
    ''' </summary>
    Public ReadOnly Property ThePages() As Pages
        Get
            Return myEFASTPrint2005.Pages
        End Get
    End Property


End Class
