' Registers the data-acquisition card chosen in a Form2 dialog, configures its analog input,
' allocates a driver buffer and pins a 1024-element double array so the driver can write into it.
' Each button click runs one buffered acquisition of 1024 samples on channel 0, polls until it
' stops, scales the raw samples into the pinned array and draws them as a trace. Closing the form
' frees the buffer, releases the card and unpins the array, so Load must run before both.
Imports System.Runtime.InteropServices

Public Class Form1
    Dim m_dev As Short
    Dim cardT As Integer
    Dim cardnum As Integer
    Dim bustype As Integer
    Private div As Integer
    Dim range As Short
    ''' <summary>
    ''' Indexed by the dialog's card-type index in the Else branch of Form1_Load, offset by bustype
    ''' * 16.
    ''' </summary>
    Dim card_value() As Integer = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 48, 50, 51, 52, 53, 55, 57}
    ''' <summary>
    ''' Indexed by the same card-type index; the chosen value sets the input range and the plot's
    ''' volts-per-height scale.
    ''' </summary>
    Dim card_range() As UInt16 = {2, 10, 10, 10, 2, 2, 2, 1, 1, 1, 10, 23, 23, 1, 1, 1}
    Dim m_data_buffer As IntPtr
    ''' <summary>
    ''' Filled by WD_AI_ContVScale through voltage_ptr and read by ShowData.
    ''' </summary>
    Dim voltage_array(1023) As Double

    ''' <summary>
    ''' Holds the array pinned from Load to FormClosing, so voltage_ptr stays valid for every click.
    ''' </summary>
    Dim gh As GCHandle
    Public voltage_ptr As IntPtr

    Private Sub ShowData(ByVal startidx As Long, ByVal acq_count As Long)
        Dim bmpShow As New Bitmap(PicScreen.Width, PicScreen.Height)
        Dim i As Long
        Dim ch As Long
        Dim idx As Long
        Dim w As Long = PicScreen.Width
        Dim ht As Long = PicScreen.Height
        Dim lastx(3) As Long
        Dim lasty(3) As Long
        Dim x As Long
        Dim y As Long
        For ch = 0 To 3
            lastx(ch) = -1
            lasty(ch) = -1
        Next ch
        Using g As Graphics = Graphics.FromImage(bmpShow)
            g.FillRectangle(Brushes.Black, 0, 0, PicScreen.Width, PicScreen.Height)
            For i = 0 To acq_count - 1
                ch = 0
                idx = i Mod acq_count

                If (ch <> 0) Then
                    x = lastx(0)
                Else
                    ' Spreads the samples so the last one lands on the right edge; with w = 400,
                    ' sample 512 of 1024 gives 512 * 400 / 1023, about 200.
                    x = i * w / (acq_count - 1)
                End If

                ' Zero volts sits at mid-height, and div volts span the full picture height. For
                ' example, with ht = 186, div = 10 and 2.5 V, y = 93 - 46.5, which rounds to about
                ' 46.
                y = ht / 2 - voltage_array(idx) * ht / div
                ' The -1 sentinel skips the first sample, since a line needs a previous point.
                If (lasty(ch) <> -1) Then
                    g.DrawLine(Pens.Yellow, lastx(ch), lasty(ch), x, y)
                End If
                lastx(ch) = x
                lasty(ch) = y
            Next i
        End Using
        ' A fresh bitmap is built on every call.
        PicScreen.Image = bmpShow
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim ret = 0
        Dim d As New Form2()
        d.ShowDialog()
        cardT = d.ComboBox1.SelectedIndex
        cardnum = d.ComboBox2.SelectedIndex
        bustype = d.ComboBox3.SelectedIndex

        ' These card types use fixed codes, and bus type 3 picks a different code for types 12 and
        ' 14.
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
            ' For example, card type 1 on bus type 2 gives 2 + 2 * 16 = 34.
            m_dev = WD_DASK.WD_Register_Card(card_value(cardT) + bustype * 16, cardnum)
        End If

        ' End stops the application, so nothing below runs without a registered card.
        If (m_dev < 0) Then
            MessageBox.Show("WD_Register_Card error!")
            End
        End If

        ' Range 2 gives div 10, range 1 gives 20, range 23 gives 4, and any other value gives 2.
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

        ret = WD_DASK.WD_AI_CH_Config(m_dev, -1, range)
        If (ret < 0) Then
            ' A failure here only shows a message, and Load carries on.
            MessageBox.Show("WD_AI_CH_Config error!")
        End If

        ' Allocated once and reused by every click until FormClosing frees it.
        m_data_buffer = WD_DASK.WD_Buffer_Alloc(m_dev, 2048)

        ' Pinning keeps the garbage collector from moving the array while the driver writes to its
        ' address.
        gh = GCHandle.Alloc(voltage_array, GCHandleType.Pinned)
        voltage_ptr = gh.AddrOfPinnedObject()

        PicScreen.BackColor = Color.Black
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Dim ret As Short
        ' The buffer is freed before the card is released.
        Call WD_DASK.WD_Buffer_Free(m_dev, m_data_buffer)
        If (m_dev >= 0) Then
            ret = WD_DASK.WD_Release_Card(m_dev)
        End If

        gh.Free()
    End Sub

    Private Sub button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles button1.Click
        Dim ret As Short
        Dim ActualCount As UInteger
        Dim BufferId As UShort

        ' The analog input is configured again on every click.
        ret = WD_DASK.WD_AI_Config(m_dev, 3, 255, 0, 0, 255)
        If (ret < 0) Then
            MessageBox.Show("WD_AI_CH_Config error!")
            Return
        End If

        ' BufferId receives the id that WD_AI_ContReadChannel uses next.
        ret = WD_DASK.WD_AI_ContBufferSetup(m_dev, m_data_buffer, 1024, BufferId)
        If (ret < 0) Then
            MessageBox.Show("WD_AI_ContBufferSetup error!")
            Return
        End If

        ' Reads 1024 samples from channel 0, matching the buffer setup and the count that ShowData
        ' draws.
        ret = WD_DASK.WD_AI_ContReadChannel(m_dev, 0, BufferId, 1024, 1, 1, 2)
        If (ret < 0) Then
            MessageBox.Show("WD_AI_ContReadChannel error!")
            Return
        End If

        Dim StartPos As UInteger
        Dim Stopped As Byte

        ' This polls until Stopped turns nonzero, on the UI thread.
        Do
            ret = WD_DASK.WD_AI_AsyncCheck(m_dev, Stopped, ActualCount)
            If (ret < 0) Then
                MessageBox.Show("WD_AI_AsyncCheck error!")
                Return
            End If
        Loop While (Stopped = 0)

        ret = WD_DASK.WD_AI_AsyncClear(m_dev, StartPos, ActualCount)
        If (ret < 0) Then
            MessageBox.Show("WD_AI_ContVScale error!")
            Return
        End If

        ' Uses the same range that was configured in Load, so each raw sample becomes volts in
        ' voltage_array.
        ret = WD_DASK.WD_AI_ContVScale(m_dev, range, m_data_buffer, voltage_ptr, 1024)
        If (ret < 0) Then
            MessageBox.Show("WD_AI_ContVScale error!")
            Return
        End If

        ShowData(0, 1024)
    End Sub
End Class
