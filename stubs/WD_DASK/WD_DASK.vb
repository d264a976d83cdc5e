' Stand-in for the analog-input acquisition card and its Windows driver class WD_DASK, neither
' of which can be had here. It simulates one rack that holds card number 0 of every card type;
' every input channel carries a sine whose amplitude in volts and period in samples come from the
' environment variables WD_DASK_AMPLITUDE and WD_DASK_PERIOD (defaults 2.5 and 256), read when an
' acquisition starts. Every function returns 0 for success or one of the negative codes below.
Public Class WD_DASK

    Public Delegate Sub CallbackDelegate()

    Private Const ErrorNoCard As Short = -1
    Private Const ErrorInvalidHandle As Short = -2
    Private Const ErrorInvalidRange As Short = -3
    Private Const ErrorInvalidBuffer As Short = -4

    ' The scan and sample intervals count ticks of a 40 MHz timebase.
    Private Const TicksPerMillisecond As Long = 40000

    Private Class Card
        Public Ranges As New Dictionary(Of Integer, Short)
        Public Callbacks As New Dictionary(Of Integer, CallbackDelegate)
        Public DoubleBuffered As Boolean
        Public Buffers As New List(Of IntPtr)
        Public Run As New Acquisition With {.Done = True}
    End Class

    Private Class Acquisition
        Public Card As Card
        Public Buffers() As IntPtr
        Public DoubleBuffered As Boolean
        Public Count As Integer
        Public FullScale As Double
        Public Milliseconds As Integer
        Public Amplitude As Double
        Public Period As Double
        Public Done As Boolean
        Public Acquired As UInteger

        ' Fills the buffers in turn, each after the time its samples take, and raises event 1
        ' after each buffer of a double-buffered run, or event 0 once a single buffer is full.
        Public Sub Acquire()
            Dim samples(Count - 1) As Short
            Dim filled As Integer = 0
            Dim callback As CallbackDelegate = Nothing
            Do
                Thread.Sleep(Milliseconds)
                SyncLock Gate
                    If Done Then Return
                    For i As Integer = 0 To Count - 1
                        Dim counts As Double = Math.Round(Amplitude * Math.Sin(2 * Math.PI * Acquired / Period) / FullScale * 32768)
                        samples(i) = CShort(Math.Max(-32768, Math.Min(32767, counts)))
                        Acquired += 1UI
                    Next
                    Marshal.Copy(samples, 0, Buffers(filled Mod Buffers.Length), Count)
                    filled += 1
                    Done = Not DoubleBuffered
                    Card.Callbacks.TryGetValue(If(DoubleBuffered, 1, 0), callback)
                End SyncLock
                If callback IsNot Nothing Then callback()
            Loop While DoubleBuffered
        End Sub
    End Class

    Private Shared ReadOnly Gate As New Object
    Private Shared ReadOnly Cards As New Dictionary(Of Short, Card)
    Private Shared NextHandle As Short

    Private Shared Function Find(ByVal CardNumber As Short) As Card
        SyncLock Gate
            Dim card As Card = Nothing
            Cards.TryGetValue(CardNumber, card)
            Return card
        End SyncLock
    End Function

    ' The full scale in volts of a range code, or 0 for an unknown code.
    Private Shared Function FullScale(ByVal AdRange As Short) As Double
        Select Case AdRange
            Case 1 : Return 10
            Case 2 : Return 5
            Case 10 : Return 1
            Case 23 : Return 2
        End Select
        Return 0
    End Function

    Private Shared Function Setting(ByVal Name As String, ByVal DefaultValue As Double) As Double
        Dim text As String = Environment.GetEnvironmentVariable(Name)
        If String.IsNullOrEmpty(text) Then Return DefaultValue
        Return Double.Parse(text, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The card type is ignored here: card number 0 always succeeds and each call adds a new
    ''' handle. The driver instead opens the installed card of that type and number.
    ''' </summary>
    Public Shared Function WD_Register_Card(ByVal CardType As UShort, ByVal CardNum As UShort) As Short
        If CardNum <> 0 Then Return ErrorNoCard
        SyncLock Gate
            Dim handle As Short = NextHandle
            Cards.Add(handle, New Card)
            NextHandle += 1S
            Return handle
        End SyncLock
    End Function

    Public Shared Function WD_Release_Card(ByVal CardNumber As Short) As Short
        SyncLock Gate
            Dim card As Card = Find(CardNumber)
            If card Is Nothing Then Return ErrorInvalidHandle
            card.Run.Done = True
            Cards.Remove(CardNumber)
        End SyncLock
        Return 0
    End Function

    Public Shared Function WD_AI_CH_Config(ByVal CardNumber As Short, ByVal Channel As Short, ByVal AdRange As Short) As Short
        SyncLock Gate
            Dim card As Card = Find(CardNumber)
            If card Is Nothing Then Return ErrorInvalidHandle
            If FullScale(AdRange) = 0 Then Return ErrorInvalidRange
            If Channel = -1 Then card.Ranges.Clear()
            card.Ranges(Channel) = AdRange
        End SyncLock
        Return 0
    End Function

    Public Shared Function WD_Buffer_Alloc(ByVal CardNumber As Short, ByVal BufferSize As UInteger) As IntPtr
        If Find(CardNumber) Is Nothing Then Return IntPtr.Zero
        Return Marshal.AllocHGlobal(CInt(BufferSize))
    End Function

    ' A running acquisition that writes into the buffer ends before the buffer is freed.
    Public Shared Function WD_Buffer_Free(ByVal CardNumber As Short, ByVal Buffer As IntPtr) As Short
        SyncLock Gate
            Dim card As Card = Find(CardNumber)
            If card Is Nothing Then Return ErrorInvalidHandle
            If card.Run.Buffers IsNot Nothing AndAlso Array.IndexOf(card.Run.Buffers, Buffer) >= 0 Then card.Run.Done = True
            Marshal.FreeHGlobal(Buffer)
        End SyncLock
        Return 0
    End Function

    ''' <summary>
    ''' In this stub every setting, the timebase included, is ignored and only the handle is
    ''' checked, whereas the driver applies these settings to the card's analog input.
    ''' </summary>
    Public Shared Function WD_AI_Config(ByVal CardNumber As Short, ByVal TimeBase As Short, ByVal DutyRestore As Short, ByVal ConvertSource As Short, ByVal DoubleEdged As Short, ByVal AutoResetBuffer As Short) As Short
        If Find(CardNumber) Is Nothing Then Return ErrorInvalidHandle
        Return 0
    End Function

    ' Mode 1 keeps the callback for the event type, mode 0 drops it.
    Public Shared Function WD_AI_EventCallBack(ByVal CardNumber As Short, ByVal Mode As Short, ByVal EventType As Short, ByVal Callback As CallbackDelegate) As Short
        SyncLock Gate
            Dim card As Card = Find(CardNumber)
            If card Is Nothing Then Return ErrorInvalidHandle
            If Mode = 0 Then
                card.Callbacks.Remove(EventType)
            Else
                card.Callbacks(EventType) = Callback
            End If
        End SyncLock
        Return 0
    End Function

    Public Shared Function WD_AI_EventCallBack_x64(ByVal CardNumber As Short, ByVal Mode As Short, ByVal EventType As Short, ByVal Callback As CallbackDelegate) As Short
        Return WD_AI_EventCallBack(CardNumber, Mode, EventType, Callback)
    End Function

    Public Shared Function WD_AI_AsyncDblBufferMode(ByVal CardNumber As Short, ByVal Enable As Boolean) As Short
        SyncLock Gate
            Dim card As Card = Find(CardNumber)
            If card Is Nothing Then Return ErrorInvalidHandle
            card.DoubleBuffered = Enable
        End SyncLock
        Return 0
    End Function

    Public Shared Function WD_AI_ContBufferSetup(ByVal CardNumber As Short, ByVal Buffer As IntPtr, ByVal ReadCount As UInteger, ByRef BufferId As UShort) As Short
        SyncLock Gate
            Dim card As Card = Find(CardNumber)
            If card Is Nothing Then Return ErrorInvalidHandle
            card.Buffers.Add(Buffer)
            BufferId = CUShort(card.Buffers.Count - 1)
        End SyncLock
        Return 0
    End Function

    ' Sync mode 2 acquires on a worker thread and returns at once; any other mode acquires first.
    Public Shared Function WD_AI_ContReadChannel(ByVal CardNumber As Short, ByVal Channel As UShort, ByVal BufferId As UShort, ByVal ReadCount As UInteger, ByVal ScanInterval As UInteger, ByVal SampleInterval As UInteger, ByVal SyncMode As UShort) As Short
        Dim run As New Acquisition
        SyncLock Gate
            Dim card As Card = Find(CardNumber)
            If card Is Nothing Then Return ErrorInvalidHandle
            Dim range As Short
            If Not card.Ranges.TryGetValue(Channel, range) AndAlso Not card.Ranges.TryGetValue(-1, range) Then Return ErrorInvalidRange
            If card.DoubleBuffered Then
                run.Buffers = card.Buffers.ToArray()
            ElseIf BufferId < card.Buffers.Count Then
                run.Buffers = {card.Buffers(BufferId)}
            End If
            If run.Buffers Is Nothing OrElse run.Buffers.Length = 0 Then Return ErrorInvalidBuffer
            run.Card = card
            run.DoubleBuffered = card.DoubleBuffered
            run.Count = CInt(ReadCount)
            run.FullScale = FullScale(range)
            ' Only ReadCount and SampleInterval set how long a buffer takes to fill. ScanInterval
            ' is ignored in this stub, which also always assumes the 40 MHz timebase, whereas the
            ' driver paces the scan by the configured timebase and both intervals.
            run.Milliseconds = CInt(CLng(ReadCount) * SampleInterval \ TicksPerMillisecond)
            run.Amplitude = Setting("WD_DASK_AMPLITUDE", 2.5)
            run.Period = Setting("WD_DASK_PERIOD", 256)
            card.Run = run
        End SyncLock
        If SyncMode = 2 Then
            Dim worker As New Thread(AddressOf run.Acquire)
            worker.IsBackground = True
            worker.Start()
        Else
            run.Acquire()
        End If
        Return 0
    End Function

    Public Shared Function WD_AI_AsyncCheck(ByVal CardNumber As Short, ByRef Stopped As Byte, ByRef AccessCount As UInteger) As Short
        SyncLock Gate
            Dim card As Card = Find(CardNumber)
            If card Is Nothing Then Return ErrorInvalidHandle
            Stopped = If(card.Run.Done, 1, 0)
            AccessCount = card.Run.Acquired
        End SyncLock
        Return 0
    End Function

    ' Ends the acquisition without waiting for its worker; no callback starts after it.
    Public Shared Function WD_AI_AsyncClear(ByVal CardNumber As Short, ByRef StartPosition As UInteger, ByRef AccessCount As UInteger) As Short
        SyncLock Gate
            Dim card As Card = Find(CardNumber)
            If card Is Nothing Then Return ErrorInvalidHandle
            card.Run.Done = True
            card.Buffers.Clear()
            StartPosition = 0
            AccessCount = card.Run.Acquired
        End SyncLock
        Return 0
    End Function

    ''' <summary>
    ''' NoWait is ignored here, so this always acts like WD_AI_AsyncClear and ends the run without
    ''' waiting, whereas the driver uses NoWait to choose whether to wait.
    ''' </summary>
    Public Shared Function WD_AI_AsyncClearEx(ByVal CardNumber As Short, ByRef StartPosition As UInteger, ByRef AccessCount As UInteger, ByVal NoWait As UInteger) As Short
        Return WD_AI_AsyncClear(CardNumber, StartPosition, AccessCount)
    End Function

    ' Volts = counts x full scale / 32768, for the range code given.
    Public Shared Function WD_AI_ContVScale(ByVal CardNumber As Short, ByVal AdRange As Short, ByVal Buffer As IntPtr, ByVal VoltageBuffer As IntPtr, ByVal Count As Integer) As Short
        If Find(CardNumber) Is Nothing Then Return ErrorInvalidHandle
        Dim scale As Double = FullScale(AdRange)
        If scale = 0 Then Return ErrorInvalidRange
        Dim samples(Count - 1) As Short
        Dim volts(Count - 1) As Double
        Marshal.Copy(Buffer, samples, 0, Count)
        For i As Integer = 0 To Count - 1
            volts(i) = samples(i) * scale / 32768
        Next
        Marshal.Copy(volts, 0, VoltageBuffer, Count)
        Return 0
    End Function

End Class
