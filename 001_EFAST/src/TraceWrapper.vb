' Sends diagnostic lines to up to three outputs, each governed by its own TraceSwitch on the 0
' (Off) to 4 (Verbose) scale: a text file in the application's base directory, the console and an
' event log. All state is shared: the switches start Off, and setting a level above zero through a
' property registers that output's listener with System.Diagnostics.Trace. Callers first ask
' DoTrace whether any output takes a given level. They then pass the line to TracePrintCom, which
' stamps it with the time and method name and writes it straight to each listener whose switch
' admits it. The instance properties ending in an underscore forward to the shared ones, so the
' levels can also be reached through an object.
Option Strict Off
Option Explicit On

<ComClass(TraceWrapper.ClassId, TraceWrapper.InterfaceId, TraceWrapper.EventsId)> _
Public NotInheritable Class TraceWrapper

    Public Const ClassId As String = "8714565D-2008-4509-8C20-E642AA223C45"
    Public Const InterfaceId As String = "288E61F6-2008-45ED-B14C-1740EF9BD02B"
    Public Const EventsId As String = "BACDAE30-2008-1357-ABDC-8006B7643210"

    Private Shared myTextLog As System.IO.FileStream
	Private Shared myTextFileListener As System.Diagnostics.TextWriterTraceListener
	''' <summary>
	''' Created once when the type loads and bound to Console.Out; the console level setter only
	''' removes and adds this one instance.
	''' </summary>
	Private Shared myConsoleListener As System.Diagnostics.TextWriterTraceListener = New System.Diagnostics.TextWriterTraceListener(Console.Out)
	Private Shared myEventLogListener As System.Diagnostics.EventLogTraceListener
    Private Shared myEventLog As System.Diagnostics.EventLog = New System.Diagnostics.EventLog("2008 EFAST Forms Print Assembly")

    ''' <summary>
    ''' Lower numbers mean more severe: a message passes when its level is at or below the switch
    ''' level, so a switch at 2 (Warning) takes Error and Warning lines.
    ''' </summary>
    Private Shared myTextFileListenerTraceSwitch As New System.Diagnostics.TraceSwitch("TextFileListener", "Output trace information to a text file")
    Private Shared myConsoleListenerTraceSwitch As New System.Diagnostics.TraceSwitch("ConsoleListener", "Output trace information to the console")
    Private Shared myEventLogListenerTraceSwitch As New System.Diagnostics.TraceSwitch("EventLogListener", "Output trace information to an event log")


    ''' <summary>
    ''' Because the switches are shared, every new instance turns all three outputs Off for the
    ''' whole process, including levels set earlier through the shared properties; listeners already
    ''' registered stay in place.
    ''' </summary>
    Public Sub New()
        Try
            myTextFileListenerTraceSwitch.Level = TraceLevel.Off
            myConsoleListenerTraceSwitch.Level = TraceLevel.Off
            myEventLogListenerTraceSwitch.Level = TraceLevel.Off
        Catch ex As Exception
        End Try
    End Sub

    Shared Sub New()
        ' Runs once before the type is first used, so any level the configuration gives these
        ' switch names is replaced by Off until a property sets it.
        Try
            myTextFileListenerTraceSwitch.Level = TraceLevel.Off
            myConsoleListenerTraceSwitch.Level = TraceLevel.Off
            myEventLogListenerTraceSwitch.Level = TraceLevel.Off
        Catch ex As Exception
        End Try
    End Sub

    Public Property TheTextFileListenerTraceLevel_() As Integer
        Get
            Return TheTextFileListenerTraceLevel
        End Get
        Set(ByVal Value As Integer)
            TheTextFileListenerTraceLevel = Value
        End Set
    End Property

    Public Shared Property TheTextFileListenerTraceLevel() As Integer
        Get
            Return CInt(myTextFileListenerTraceSwitch.Level)
        End Get
        Set(ByVal Value As Integer)
            ' Out-of-range values are clamped, so -3 becomes 0 (Off) and 9 becomes 4 (Verbose). A
            ' level of 0 changes only the switch: the listener and its file stay registered and
            ' open, and TracePrintCom stops writing to them.
            If Value < 0 Then Value = 0
            If Value > 4 Then Value = 4
            myTextFileListenerTraceSwitch.Level = CType(Value, TraceLevel)
            Dim dt As DateTime = Now
            Dim txt As String = dt.ToString
            If Value > 0 Then
                ' The current time's text has its separators turned into underscores so it can sit
                ' in a file name, for example "12:30:05" becomes "12_30_05". The exact text
                ' follows the current culture, and two calls within the same second name the same
                ' file, which OpenOrCreate reopens and writes over from its start.
                txt = txt.Replace(":"c, "_"c)
                txt = txt.Replace(","c, "_"c)
                txt = txt.Replace(" "c, "_"c)
                txt = txt.Replace("/"c, "_"c)
                txt = txt.Replace("\"c, "_"c)
                ' A file opened by an earlier call is closed and its listener taken out first.
                If myTextFileListener IsNot Nothing Then
                    System.Diagnostics.Trace.Listeners.Remove(myTextFileListener)
                    myTextFileListener.Close()
                End If
                TraceWrapper.myTextLog = New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "\Trace" & txt & ".txt", IO.FileMode.OpenOrCreate)
                TraceWrapper.myTextFileListener = New System.Diagnostics.TextWriterTraceListener(myTextLog)
                System.Diagnostics.Trace.Listeners.Add(myTextFileListener)
            End If
        End Set
    End Property


    Public Property TheConsoleListenerTraceLevel_() As Integer
        Get
            Return TheConsoleListenerTraceLevel
        End Get
        Set(ByVal Value As Integer)
            TheConsoleListenerTraceLevel = Value
        End Set
    End Property

    Public Shared Property TheConsoleListenerTraceLevel() As Integer
        Get
            Return CInt(myConsoleListenerTraceSwitch.Level)
        End Get
        Set(ByVal Value As Integer)
            If Value < 0 Then Value = 0
            If Value > 4 Then Value = 4
            myConsoleListenerTraceSwitch.Level = CType(Value, TraceLevel)
            If Value > 0 Then
                ' The one shared console listener is taken out before it is added, so it is
                ' registered once however often a level above zero is set.
                System.Diagnostics.Trace.Listeners.Remove(myConsoleListener)
                System.Diagnostics.Trace.Listeners.Add(myConsoleListener)
            End If
        End Set
    End Property


    Public Property TheEventLogListenerTraceLevel_() As Integer
        Get
            Return TheEventLogListenerTraceLevel
        End Get
        Set(ByVal Value As Integer)
            TheEventLogListenerTraceLevel = Value
        End Set
    End Property

    Public Shared Property TheEventLogListenerTraceLevel() As Integer
        Get
            Return CInt(myEventLogListenerTraceSwitch.Level)
        End Get
        Set(ByVal Value As Integer)
            If Value < 0 Then Value = 0
            If Value > 4 Then Value = 4
            myEventLogListenerTraceSwitch.Level = CType(Value, TraceLevel)
            If Value > 0 Then
                ' The source is set on each call before a new EventLogTraceListener wraps the
                ' shared log, so entries written through the listener carry this source name.
                myEventLog.Source = "Trace Output EFAST Forms Print Assembly 2008"
                ' A listener made by an earlier call is taken out first. The event log it wrote to
                ' is the shared one, which the new listener goes on using.
                If myEventLogListener IsNot Nothing Then System.Diagnostics.Trace.Listeners.Remove(myEventLogListener)
                TraceWrapper.myEventLogListener = New System.Diagnostics.EventLogTraceListener(myEventLog)
                System.Diagnostics.Trace.Listeners.Add(myEventLogListener)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Indents one step per level past Error, six spaces a step: Error (1) gets none, while Info
    ''' (3) runs i from 2 to 3 for two steps, 12 spaces. Called with doIndent False it undoes the
    ''' same count, so calls must come in pairs with the same level.
    ''' </summary>
    Private Shared Sub SetIndentLevel(ByVal traceLevel As TraceLevel, ByVal doIndent As Boolean)
        If traceLevel = TraceLevel.Off Then Exit Sub
        System.Diagnostics.Trace.IndentSize = 6
        Dim i As Integer
        Dim iMax As Integer = CInt(traceLevel)
        For i = 2 To iMax
            If doIndent Then System.Diagnostics.Trace.Indent() Else System.Diagnostics.Trace.Unindent()
        Next
    End Sub


    ''' <summary>
    ''' Returns True when at least one switch admits aLevel. With the console at 2 (Warning) and the
    ''' others Off, Error (1) gives True and Verbose (4) gives False. Callers use it to skip
    ''' building stack frames and messages when nothing would be written.
    ''' </summary>
    Friend Overloads Shared Function DoTrace(ByVal aLevel As TraceLevel) As Boolean
        If aLevel = TraceLevel.Off Then Return False
        If aLevel <= myConsoleListenerTraceSwitch.Level Then Return True
        If aLevel <= myEventLogListenerTraceSwitch.Level Then Return True
        If aLevel <= myTextFileListenerTraceSwitch.Level Then Return True
        Return False
    End Function


    Friend Overloads Shared Sub TracePrintCom(ByVal traceLine As String, _
                                        ByVal traceLevel As TraceLevel, _
                                        ByVal aMethod As String)

        ' An empty or missing line becomes "Unavailable", and every line break becomes a space, so
        ' each message stays on one output line, read as time, method and text joined by ", ".
        If traceLine Is Nothing OrElse traceLine.Length = 0 Then traceLine = "Unavailable"
        traceLine = traceLine.Replace(vbCrLf, " ")
        traceLine = traceLine.Replace(vbCr, " ")
        traceLine = traceLine.Replace(vbLf, " ")
        ' The indent made here is undone at the end. Each write below sits in its own Try, so the
        ' unindent is always reached and one failing output does not stop the others.
        SetIndentLevel(traceLevel, True)
        Dim s As String() = New String(4) {}
        s(0) = Now.ToString
        s(1) = ", "
        s(2) = aMethod
        s(3) = ", "

        s(4) = traceLine

        Dim traceData As String = String.Concat(s)
        Try
            ' Writes go straight to the listener objects rather than through Trace, so each output
            ' is filtered by its own switch here, and the Flush pushes each line out as soon as it
            ' is written.
            If myTextFileListenerTraceSwitch.Level > 0 Then
                If traceLevel <= myTextFileListenerTraceSwitch.Level Then
                    myTextFileListener.WriteLine(traceData)
                    myTextFileListener.Flush()
                End If
            End If
        Catch ex As Exception

        End Try
        Try
            If myConsoleListenerTraceSwitch.Level > 0 Then
                If traceLevel <= myConsoleListenerTraceSwitch.Level Then
                    myConsoleListener.WriteLine(traceData)
                    myConsoleListener.Flush()
                End If
            End If
        Catch ex As Exception

        End Try
        Try
            If myEventLogListenerTraceSwitch.Level > 0 Then
                If traceLevel <= myEventLogListenerTraceSwitch.Level Then
                    myEventLogListener.WriteLine(traceData)
                    myEventLogListener.Flush()
                End If
            End If
        Catch ex As Exception
            ' The static flag is cleared before the nested report, so an event log failure is
            ' reported at most once per process, and a second failure inside that nested call
            ' cannot recurse again.
            Static MightBeVeryBusy As Boolean = True
            If MightBeVeryBusy Then
                MightBeVeryBusy = False
                If DoTrace(TraceLevel.Error) Then Dim st As New System.Diagnostics.StackTrace(True), sf As System.Diagnostics.StackFrame = st.GetFrame(0) : TracePrintCom("Event log trace listener is full.", TraceLevel.Error, sf.GetMethod.Name)
            End If

        End Try

        SetIndentLevel(traceLevel, False)
    End Sub

End Class
