' Acquires one block of analog input from a card registered through the WD_DASK library, and plots
' it as a yellow trace. At load time a dialog chooses the card, which is registered and given a
' range code, a driver buffer and a pinned managed array for scaled volts. The start button
' registers CallBack for the acquisition event, sets up the buffer and starts a 1024-sample read
' on channel 0. When the event fires, CallBack scales the raw buffer into the pinned array and
' UpdatePlot draws it on the UI thread. Closing frees the buffer, releases the card and unpins the
' array.
Imports System.Runtime.InteropServices

Namespace D9820_AI_Single_Buffer_Callback
Public Class Form1

    'Global Variable
    Dim m_dev As Int16
    Dim cardT, cardnum, bustype As Integer
    Dim range As Int16
    Dim div As Integer
    ''' <summary>
    ''' Indexed by the dialog's card selection; in the default branch the code becomes
    ''' card_value(cardT) + bustype * 16, so cardT 1 with bustype 2 registers code 34.
    ''' </summary>
    Dim card_value() As Integer = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 48, 50, 51, 52, 53, 55, 57}
    ''' <summary>
    ''' Range code per selection index; Form1_Load maps it to div, which is 10 for 2, 20 for 1, 4
    ''' for 23 and 2 otherwise.
    ''' </summary>
    Dim card_range() As UInt16 = {2, 10, 10, 10, 2, 2, 2, 1, 1, 1, 10, 23, 23, 1, 1, 1}
    Dim m_data_buffer As IntPtr
    Dim gh As GCHandle
    Public voltage_ptr As IntPtr
    ''' <summary>
    ''' Upper bound 1024 gives 1025 elements, of which the first 1024 are filled by WD_AI_ContVScale
    ''' and plotted.
    ''' </summary>
    Dim voltage_array(1024) As Double
    ''' <summary>
    ''' Held in a field so the delegate passed to native code stays reachable and is not collected
    ''' while the driver can still call it.
    ''' </summary>
    Private m_del As WD_DASK.CallbackDelegate

    Private Sub ShowData(ByVal startidx As Long, ByVal acq_count As Long)
        Dim i, ch, x, y As Long
        Dim wid, ht As Long
        Dim lastx(3), lasty(3) As Long
        Dim idx As Long

        Dim back_img As New Bitmap(PicScreen.Width, PicScreen.Height)  'set the buffer
        wid = PicScreen.Width
        ht = PicScreen.Height

        For i = 0 To 3
            lastx(i) = -1
            lasty(i) = -1
        Next i

        Using grBack As Graphics = Graphics.FromImage(back_img)

            'the background color
            grBack.FillRectangle(Brushes.Black, 0, 0, PicScreen.Width, PicScreen.Height)
            For i = 0 To acq_count - 1

                ch = 0

                idx = i Mod acq_count

                If ch <> 0 Then
                    x = lastx(0)
                Else
                    ' Spreads the samples across the full width, so i = acq_count - 1 lands on the
                    ' right edge, as with 1023 * 512 / 1023 = 512.
                    x = (i * wid) / (acq_count - 1)
                End If

                ' Puts zero volts at mid-height; with ht 200 and div 10, 5 V gives 100 - 100 = 0,
                ' the top edge.
                y = CLng(ht / 2 - voltage_array(idx) * ht / div)

                ' The first point only records its position, because lasty starts at -1.
                If lasty(ch) <> -1 Then
                    grBack.DrawLine(Pens.Yellow, lastx(ch), lasty(ch), x, y)
                End If
                lastx(ch) = x
                lasty(ch) = y

            Next i

        End Using
        PicScreen.Image = back_img
    End Sub

    '***************************************************************************************
    'Sub name:	UpdatePlot()
    ' 
    'Input parameters :	None 	
    '
    'Return parameters :	None	
    '
    'Description: Draw the data on the UI thread and enable the start button again	
    '****************************************************************************************

    Private Sub UpdatePlot()
        ' CallBack may run on a thread other than the UI thread, so the call is re-run through
        ' Invoke before it touches controls.
        If InvokeRequired Then
            Invoke(New MakeDelegate(AddressOf UpdatePlot))
            Return
        End If

        ShowData(0, 1024)

        button1.Enabled = True

    End Sub

    Private Delegate Sub MakeDelegate()

    '***************************************************************************************
    'Sub name:	Form1_Load()
    ' 
    'Input parameters :	sender (in)	
    '                   e (in)
    '
    'Return parameters :	None	
    '
    'Description: Device initialization and get channel, range, gain value
    '****************************************************************************************

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim result As Int16
        Dim inputform As New Form2()

        'Get Card Type
        inputform.ShowDialog()
        ' The SelectedIndex values pick the card type, card number and bus type used below.
        cardT = inputform.ComboBox1.SelectedIndex
        cardnum = inputform.ComboBox2.SelectedIndex
        bustype = inputform.ComboBox3.SelectedIndex

        m_del = New WD_DASK.CallbackDelegate(AddressOf Me.CallBack)

        'Register Card
        If (cardT = 0) Then
            m_dev = WD_DASK.WD_Register_Card(1, cardnum)
        ElseIf (cardT = 10) Then
            m_dev = WD_DASK.WD_Register_Card(48, cardnum)
        ElseIf (cardT = 11) Then
            m_dev = WD_DASK.WD_Register_Card(50, cardnum)
        ElseIf (cardT = 12) Then
            If (bustype = 3) Then
                m_dev = WD_DASK.WD_Register_Card(52, cardnum)
            Else
                m_dev = WD_DASK.WD_Register_Card(51, cardnum)
            End If
        ElseIf (cardT = 13) Then
            m_dev = WD_DASK.WD_Register_Card(53, cardnum)
        ElseIf (cardT = 14) Then
            If (bustype = 3) Then
                m_dev = WD_DASK.WD_Register_Card(57, cardnum)
            Else
                m_dev = WD_DASK.WD_Register_Card(55, cardnum)
            End If
        Else
            m_dev = WD_DASK.WD_Register_Card(card_value(cardT) + bustype * 16, cardnum)
        End If

        ' A negative handle means registration failed, and End stops the application.
        If (m_dev < 0) Then
            MessageBox.Show("WD_Register_Card error!")
            End
        End If

        'Get range and gain value
        range = card_range(cardT)

        If (range = 2) Then
            div = 10
        ElseIf (range = 1) Then
            div = 20
        Else
            If (range = 23) Then
                div = 4
            Else
                div = 2
            End If
        End If

        result = WD_DASK.WD_AI_CH_Config(m_dev, -1, range)
        If (result < 0) Then
            MessageBox.Show("WD_AI_CH_Config error!")
        End If

        ' Allocated once and reused by every acquisition until FormClosing frees it.
        m_data_buffer = WD_DASK.WD_Buffer_Alloc(m_dev, 2048)

        ' Pinning keeps the array's address fixed, so the native scaling call can write through
        ' voltage_ptr until FormClosing frees the handle.
        gh = GCHandle.Alloc(voltage_array, GCHandleType.Pinned)
        voltage_ptr = gh.AddrOfPinnedObject()

        PicScreen.BackColor = Color.Black

    End Sub

    '***************************************************************************************
    'Sub name:	button1_Click()
    ' 
    'Input parameters :	sender (in)	
    '                   e (in)
    '
    'Return parameters :	None	
    '
    'Description:   Configure analog input card and start acquisition
    '****************************************************************************************

    Private Sub button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button1.Click
        Dim result As Int16
        Dim buffer_id As UInt16

        ''Set up event callback function
        result = WD_DASK.WD_AI_EventCallBack_x64(m_dev, 1, 0, m_del)
        If (result < 0) Then
            MessageBox.Show("WD_AI_EventCallBack error!")
            Return
        End If

        result = WD_DASK.WD_AI_Config(m_dev, 3, 255, 0, 0, 255)
        If (result < 0) Then
            MessageBox.Show("WD_AI_CH_Config error!")
            Return
        End If

        ' buffer_id is filled here and passed to WD_AI_ContReadChannel.
        result = WD_DASK.WD_AI_ContBufferSetup(m_dev, m_data_buffer, 1024, buffer_id)
        If (result < 0) Then
            MessageBox.Show("WD_AI_ContBufferSetup error!")
            Return
        End If

        ' The button stays disabled until UpdatePlot runs or the start or CallBack fails, so only one
        ' acquisition is started at a time.
        button1.Enabled = False

        ' Reads 1024 samples from channel 0 into the buffer set up above; completion raises the
        ' event that calls CallBack.
        result = WD_DASK.WD_AI_ContReadChannel(m_dev, 0, buffer_id, 1024, 1, 1, 2)
        If (result < 0) Then
            MessageBox.Show("WD_AI_ContReadChannel error!")
            button1.Enabled = True
            Return
        End If

    End Sub

    Sub CallBack()
        Dim access_cnt As UInt32
        Dim result As Int16
        Dim start_pos As UInt32

        ' start_pos and access_cnt are filled by the call and are not used after it.
        result = WD_DASK.WD_AI_AsyncClear(m_dev, start_pos, access_cnt)
        If result < 0 Then
            MessageBox.Show("WD_AI_ContVScale error!")
            ' Re-enables the start button on the UI thread so another acquisition can be started
            ' after the failure.
            Invoke(New MakeDelegate(Sub() button1.Enabled = True))
            Return
        End If

        ''convert to the voltage value in terms of volts based on Range setting and save in a global array
        result = WD_DASK.WD_AI_ContVScale(m_dev, range, m_data_buffer, voltage_ptr, 1024)
        If (result < 0) Then
            MessageBox.Show("WD_AI_ContVScale error!")
            Invoke(New MakeDelegate(Sub() button1.Enabled = True))
            Return
        Else
            UpdatePlot()
        End If

    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The driver buffer is freed before the card is released, and the pinned array is unpinned
        ' last.
        WD_DASK.WD_Buffer_Free(m_dev, m_data_buffer)
        If (m_dev >= 0) Then
            WD_DASK.WD_Release_Card(m_dev)
        End If

        gh.Free()
    End Sub

End Class
End Namespace
