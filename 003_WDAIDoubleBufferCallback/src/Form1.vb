' Streams analog channel 0 of a card opened through the WD_DASK library in double-buffered
' continuous mode and draws each completed block as a yellow trace. Form1_Load registers the card
' chosen in Form2, sets the input range, and allocates two 4000-sample raw buffers plus a pinned
' Double array. button1 arms the callback and starts acquisition, and Button2 stops it. Each
' callback scales the buffer picked by the parity of index into the pinned array, then draws
' through UpdatePlot on the UI thread. FormClosing frees driver buffers before releasing the card,
' then frees host memory and the pin.
Imports System.Runtime.InteropServices
Imports WD_DASK


Public Class Form1

    Dim m_dev As Int16
    ''' <summary>
    ''' Count of callbacks since the last start. Even values read data_buffer_0 and odd values read
    ''' data_buffer_1, so it must be reset to 0 whenever acquisition restarts.
    ''' </summary>
    Dim index As Integer
    Dim cardT As Integer
    Dim cardnum As Integer
    Dim bustype As Integer
    Dim range As Int16
    Dim div As Integer

    Dim alloc As Integer
    Dim m_del As CallbackDelegate

    ''' <summary>
    ''' Indexed by the Form2 card-type selection. The result is the base code passed to
    ''' WD_Register_Card when no special case in Form1_Load applies.
    ''' </summary>
    Dim card_value() As Integer = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 48, 50, 51, 52, 53, 55, 57}
    ''' <summary>
    ''' Indexed by the same selection. The value goes to WD_AI_CH_Config and WD_AI_ContVScale and
    ''' also picks the plot's vertical scale div.
    ''' </summary>
    Dim card_range() As UInt16 = {2, 10, 10, 10, 2, 2, 2, 1, 1, 1, 10, 23, 23, 1, 1, 1}

    ''' <summary>
    ''' Each buffer holds 4000 raw 16-bit samples (8000 bytes), which the driver fills alternately.
    ''' </summary>
    Dim data_buffer_0 As System.IntPtr
    Dim data_buffer_1 As System.IntPtr

    ''' <summary>
    ''' 4000 scaled values, pinned in Form1_Load so the driver can write into it through
    ''' voltage_ptr.
    ''' </summary>
    Dim voltage_array(3999) As Double
    Dim gh As GCHandle
    Public voltage_ptr As System.IntPtr
    Private objDelegate As MakeDelegate
    Private Delegate Sub MakeDelegate()


    ''' <summary>
    ''' Clears the bitmap and draws acq_count points of voltage_array as one polyline. Only channel
    ''' 0 is ever plotted, and startidx is not used.
    ''' </summary>
    Private Sub ShowData(ByVal startidx As Long, ByVal acq_count As Long)

        Dim i As Long
        Dim idx As Long
        Dim height As Long
        Dim width As Long
        Dim ch As Long
        Dim NextX As Long
        Dim NextY As Long
        Dim LastX(3) As Long
        Dim LastY(3) As Long

        width = PicScreen.Width()
        height = PicScreen.Height()

        For ch = 0 To 3
            ' -1 marks that no previous point exists yet, so the first sample draws no line.
            LastX(ch) = -1
            LastY(ch) = -1
        Next

        Using g As Graphics = Graphics.FromImage(PicScreen.Image)
            g.FillRectangle(Brushes.Black, 0, 0, PicScreen.Width, PicScreen.Height)

            For i = 0 To acq_count - 1
                ch = 0
                idx = i Mod (acq_count)

                If (ch <> 0) Then
                    NextX = LastX(0)
                Else
                    ' Spreads the points across the full width. For example, with width 400 and
                    ' acq_count 4000, i=0 maps to 0 and i=3999 maps to 400.
                    NextX = (i * width) / (acq_count - 1)
                End If

                ' Zero volts sits at mid-height, and the full height spans div volts. For example,
                ' with height 200 and div 10, an input of 5 gives 100 - 100 = 0, which is the top
                ' edge.
                NextY = height / 2 - (voltage_array(idx) * height) / div

                If (LastY(ch) <> -1) Then
                    g.DrawLine(Pens.Yellow, LastX(ch), LastY(ch), NextX, NextY)
                End If

                LastX(ch) = NextX
                LastY(ch) = NextY
            Next

        End Using

        ' The drawing went into the Image bitmap, so the control is repainted at once to show it.
        PicScreen.Invalidate()
        PicScreen.Update()

    End Sub

    Private Sub UpdatePlot()
        ShowData(0, 4000)
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Form2 As New Form2
        Dim errno As Int16


        Form2.ShowDialog()

        cardT = Form2.ComboBox1.SelectedIndex
        cardnum = Form2.ComboBox2.SelectedIndex
        bustype = Form2.ComboBox3.SelectedIndex

        alloc = 0

        ' Stored in a field so the delegate handed to the driver stays referenced for the form's
        ' lifetime.
        m_del = New CallbackDelegate(AddressOf Me.CallBack)
        objDelegate = New MakeDelegate(AddressOf Me.UpdatePlot)

        If (cardT = 0) Then
            m_dev = WD_Register_Card(1, cardnum)
        ElseIf (cardT = 10) Then
            m_dev = WD_Register_Card(48, cardnum)
        ElseIf (cardT = 11) Then
            m_dev = WD_Register_Card(50, cardnum)
        ElseIf (cardT = 12) Then
            If (bustype = 3) Then
                m_dev = WD_Register_Card(52, cardnum)
            Else
                m_dev = WD_Register_Card(51, cardnum)
            End If
        ElseIf (cardT = 13) Then
            m_dev = WD_Register_Card(53, cardnum)
        ElseIf (cardT = 14) Then
            If (bustype = 3) Then
                m_dev = WD_Register_Card(57, cardnum)
            Else
                m_dev = WD_Register_Card(55, cardnum)
            End If
        Else
            ' For example, selection 1 on bustype 1 registers code 2 + 1*16 = 18.
            m_dev = WD_Register_Card(card_value(cardT) + bustype * 16, cardnum)
        End If

        If (m_dev < 0) Then
            MessageBox.Show("WD_Register_Card error!")
            End
        End If

        range = card_range(cardT)

        If (range = 2) Then
            div = 10
        ElseIf (range = 1) Then
            div = 20
        ElseIf (range = 23) Then
            div = 4
        Else
            div = 2
        End If

        'Set all channels ( -1 ) to range.
        errno = WD_AI_CH_Config(m_dev, -1, range)

        If (errno < 0) Then
            MessageBox.Show("WD_AI_CH_Config error!")
        End If

        ' Selections from 10 upward use driver-allocated buffers. The value of alloc records which
        ' allocator was used, so FormClosing frees the buffers the matching way.
        If (cardT >= 10) Then
            data_buffer_0 = WD_Buffer_Alloc(m_dev, 4000 * 2)
            data_buffer_1 = WD_Buffer_Alloc(m_dev, 4000 * 2)
            alloc = 2
        Else
            data_buffer_0 = Marshal.AllocHGlobal(4000 * 2)
            data_buffer_1 = Marshal.AllocHGlobal(4000 * 2)
            alloc = 1
        End If

        ' Pinning keeps the array from moving while the driver writes through voltage_ptr, and the
        ' pin lasts until FormClosing.
        gh = GCHandle.Alloc(voltage_array, GCHandleType.Pinned)
        voltage_ptr = gh.AddrOfPinnedObject()

        PicScreen.BackColor = Color.Black
        PicScreen.Image = New Bitmap(PicScreen.Width, PicScreen.Height)

    End Sub
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Dim errno As Int16

        ' Driver buffers are freed with the card's handle, so before the card is released.
        If (alloc = 2) Then
            WD_Buffer_Free(m_dev, data_buffer_0)
            WD_Buffer_Free(m_dev, data_buffer_1)
        End If

        If (m_dev >= 0) Then
            errno = WD_Release_Card(m_dev)
        End If

        If (alloc = 1) Then
            Marshal.FreeHGlobal(data_buffer_0)
            Marshal.FreeHGlobal(data_buffer_1)
        End If

        gh.Free()

    End Sub

    Private Sub button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button1.Click
        Dim ret As Int16
        Dim BufferId As UInt16

        button1.Enabled = 0
        Button2.Enabled = 1

        ' Registers the callback before the scan starts, so no completed buffer is missed.
        ret = WD_AI_EventCallBack(m_dev, 1, 1, m_del)
        If (ret < 0) Then
            MessageBox.Show("WD_AI_EventCallBack error!")
        End If

        ret = WD_AI_Config(m_dev, 3, 255, 0, 0, 255)

        'AI_AsyncDblBufferMode must be enabled when using "Callback" with double buffered.
        ret = WD_AI_AsyncDblBufferMode(m_dev, 255)
        If (ret < 0) Then
            MessageBox.Show("D2K_AI_AsyncDblBufferMode error!")
            Return
        End If

        ' Both buffers are set up in order. BufferId keeps the second returned id, which
        ' WD_AI_ContReadChannel then uses.
        ret = WD_AI_ContBufferSetup(m_dev, data_buffer_0, 4000, BufferId)
        If (ret < 0) Then
            MessageBox.Show("WD_AI_ContBufferSetup error!")
            Return
        End If

        ret = WD_AI_ContBufferSetup(m_dev, data_buffer_1, 4000, BufferId)
        If (ret < 0) Then
            MessageBox.Show("WD_AI_ContBufferSetup error!")
            Return
        End If

        index = 0

        ' Starts a 4000-sample continuous scan of channel 0, and the driver calls CallBack as each
        ' half of the double buffer completes.
        ret = WD_AI_ContReadChannel(m_dev, 0, BufferId, 4000, 1000, 1000, 2)

        If (ret < 0) Then
            MessageBox.Show("WD_AI_ContReadChannel error!")
        End If

    End Sub

    Sub CallBack()
        Dim retval As Int16

        If ((index Mod 2) = 0) Then
            retval = WD_AI_ContVScale(m_dev, range, data_buffer_0, voltage_ptr, 4000)
        Else
            retval = WD_AI_ContVScale(m_dev, range, data_buffer_1, voltage_ptr, 4000)
        End If

        If (retval < 0) Then
            MessageBox.Show("WD_AI_ContVScale error!")
            ' The index is still advanced on error so that the next callback reads the other
            ' buffer.
            index = index + 1
            Return
        End If

        'Only the original thread that created a GUI can use its controls.
        If (Me.InvokeRequired) Then
            ' Invoke waits until UpdatePlot has finished, so this callback returns only after
            ' drawing.
            Me.Invoke(objDelegate)
        Else
            ShowData(0, 4000)
        End If

        index = index + 1

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim retval As Int16
        Dim AccessCnt, StartPos As UInt32

        Button2.Enabled = 0

        ' Stops the asynchronous scan. StartPos and AccessCnt receive values from the driver but
        ' are not used afterwards.
        retval = WD_AI_AsyncClearEx(m_dev, StartPos, AccessCnt, 1)

        button1.Enabled = 1
        ' Reset so that the next start reads data_buffer_0 first.
        index = 0

    End Sub

End Class
