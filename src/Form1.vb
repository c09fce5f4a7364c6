' Shows each Windows page file as a row with its name, a usage bar and size columns, all read
' through WMI. Loading the form enumerates the page files once into the shared instances array and
' sizes the window to fit them. After that, a timer keeps refreshing the usage figures into the
' same array slots and repaints. Painting reads only that array, drawing one bar per file and a
' totals row below. Rows from the two WMI queries are matched by position, so both queries must
' list the files in the same order.
Imports System.Management


Public Class Form1

    ''' <summary>
    ''' Width of every usage bar in pixels. Because it is 100, a percentage maps directly to pixels,
    ''' so 25% fills 25 pixels.
    ''' </summary>
    Const maxwid As Integer = 100

    ''' <summary>
    ''' One page file row. Sizes come from WMI in megabytes. CurrentSize is later replaced by the
    ''' file's length on disk in MiB when the two differ.
    ''' </summary>
    Structure TInstance
        Public Name As String
        Public InitialSize As Integer
        Public MaximumSize As Integer
        Public CurrentSize As Integer
        Public CurrentUsage As Integer
        Public PeakUsage As Integer
        Public percentage As Double
    End Structure

    ''' <summary>
    ''' Filled once by EnumerateInstances, updated in place by GetPageFileInfo and read by
    ''' Form1_Paint. instancecount holds its element count.
    ''' </summary>
    Dim instances() As TInstance
    Dim instancecount As Integer

    ''' <summary>
    ''' X position where the bars start: the widest measured file name plus 5 pixels, set at load.
    ''' </summary>
    Dim globaloffsx As Integer


    Private Sub btnGet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        GetPageFileInfo()
        Refresh()
    End Sub

    ''' <summary>
    ''' Refreshes usage, peak and size for each row from Win32_PageFileUsage, writing into existing
    ''' slots in enumeration order. It must run after EnumerateInstances has named the rows.
    ''' </summary>
    Private Sub GetPageFileInfo()
        Dim c As Integer
        Dim fi As IO.FileInfo

        Dim mScope As System.Management.ManagementScope
        Dim mQuery As ObjectQuery
        Dim mSearcher As Object
        Dim moReturn As ManagementObject
        Dim moReturnCollection As ManagementObjectCollection

        mScope = New Management.ManagementScope("root\CIMV2")
        mScope.Connect()

        mQuery = New ObjectQuery("Select * From Win32_PageFileUsage")

        mSearcher = New ManagementObjectSearcher(mScope, mQuery)
        moReturnCollection = mSearcher.Get

        c = 0

        ' Allocates only when enumeration found no rows; otherwise the array from
        ' EnumerateInstances keeps its names and configured sizes.
        If instancecount = 0 Then ReDim Preserve instances(moReturnCollection.Count - 1)

        For Each moReturn In moReturnCollection
            instances(c).CurrentUsage = CInt(moReturn("CurrentUsage"))
            instances(c).PeakUsage = CInt(moReturn("PeakUsage"))
            instances(c).CurrentSize = CInt(moReturn("AllocatedBaseSize"))

            ' Uses the row's Name as the file path for reading the real length on disk.
            fi = My.Computer.FileSystem.GetFileInfo(instances(c).Name)

            ' Converts bytes to whole MiB by integer division, e.g. 2147483648 bytes gives 2048.
            Dim actsize As Long = fi.Length \ 1024 \ 1024

            If instances(c).CurrentSize <> actsize Then
                instances(c).CurrentSize = actsize
            End If

            c = c + 1
        Next

        moReturnCollection.Dispose()
        mSearcher.Dispose()
    End Sub


    ''' <summary>
    ''' Builds the row list from configured page file settings. When none are configured, it falls
    ''' back to the usage class and uses the allocated size for both Min and Max.
    ''' </summary>
    Private Sub EnumerateInstances()
        Dim c As Integer

        Dim mScope As System.Management.ManagementScope
        Dim mQuery As ObjectQuery
        Dim mSearcher As Object
        Dim moReturn As ManagementObject
        Dim moReturnCollection As ManagementObjectCollection

        mScope = New Management.ManagementScope("root\CIMV2")
        mScope.Connect()

        mQuery = New ObjectQuery("Select * From Win32_PageFileSetting")

        mSearcher = New ManagementObjectSearcher(mScope, mQuery)
        moReturnCollection = mSearcher.Get

        instancecount = moReturnCollection.Count

        If instancecount <> 0 Then
            ' ReDim without Preserve discards any earlier rows.
            ReDim instances(instancecount - 1)
            c = 0
            For Each moReturn In moReturnCollection
                instances(c).Name = CStr(moReturn("Name"))
                instances(c).InitialSize = CInt(moReturn("InitialSize"))
                instances(c).MaximumSize = CInt(moReturn("MaximumSize"))

                c = c + 1
            Next
        Else
            mQuery = New ObjectQuery("Select * From Win32_PageFileUsage")

            mSearcher = New ManagementObjectSearcher(mScope, mQuery)
            moReturnCollection = mSearcher.Get

            instancecount = moReturnCollection.Count

            ' If the usage query also returns nothing, this yields an empty array, so painting
            ' shows only the totals row.
            ReDim instances(instancecount - 1)

            ' c is still 0 here because the first branch did not run.
            For Each moReturn In moReturnCollection
                instances(c).Name = CStr(moReturn("Name"))
                instances(c).InitialSize = CInt(moReturn("AllocatedBaseSize"))
                instances(c).MaximumSize = CInt(moReturn("AllocatedBaseSize"))

                c = c + 1
            Next

        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim font As Font = New Font("Courier New", 8)

        EnumerateInstances()

        Dim g As Graphics = CreateGraphics()

        Dim strsize As Integer
        Dim maxstrsize As Integer = 0

        For c As Integer = 0 To instancecount - 1
            ' The extra 5 pixels leave a gap between the longest name and the bar.
            strsize = CInt(g.MeasureString(instances(c).Name, font).Width + 5)
            If strsize > maxstrsize Then maxstrsize = strsize
        Next

        globaloffsx = maxstrsize

        Dim sz As System.Drawing.Size = ClientSize

        ' One 12-pixel step per file plus one for the total row, e.g. two files give 24 + 36 = 60.
        sz.Height = 24 + 12 * (instancecount + 1)

        ' Room for the name column, the bar and five 30-pixel value columns plus a margin.
        sz.Width = globaloffsx + maxwid + 162

        ClientSize = sz

        ' Fills the rows once before the timer starts repeating the refresh.
        GetPageFileInfo()
        Refresh()

        Timer1.Enabled = True

    End Sub

    Private Sub btnGet_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub

    Private Sub Form1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        Dim tc As Integer
        Dim te As Integer
        Dim tp As Integer

        Dim g As Graphics = e.Graphics

        Dim y As Integer

        Dim p As Integer
        Dim perc As Integer

        Dim offsx As Integer = globaloffsx

        Dim font As Font = New Font("Courier New", 8)
        Dim solidBrush As SolidBrush = New SolidBrush(Color.Black)

        ' Headers start at 30-pixel steps. Values below are right-aligned at the next step, so
        ' each number ends where the following header begins.
        g.DrawString("Min", font, solidBrush, offsx + maxwid + 6, 1)
        g.DrawString("Max", font, solidBrush, offsx + maxwid + 6 + 30, 1)
        g.DrawString("Cur", font, solidBrush, offsx + maxwid + 6 + 60, 1)
        g.DrawString("Usg", font, solidBrush, offsx + maxwid + 6 + 90, 1)
        g.DrawString("Peak", font, solidBrush, offsx + maxwid + 6 + 120, 1)

        Dim sf As New StringFormat

        sf.Alignment = StringAlignment.Far

        For c As Integer = 0 To instancecount - 1
            Dim s As String = instances(c).Name

            y = 12 + 12 * c

            g.DrawString(s, font, solidBrush, 1, y)
            g.FillRectangle(Brushes.LightGray, offsx, y + 3, maxwid, 10)

            If instances(c).CurrentSize <> 0 Then
                ' Example: usage 512 of a 2048 MiB file gives 25, filling 25 of the 100 bar
                ' pixels; peak 1024 puts the blue mark at 50.
                perc = CInt(instances(c).CurrentUsage / instances(c).CurrentSize * 100)
                p = CInt(instances(c).PeakUsage / instances(c).CurrentSize * 100)
            Else
                perc = 0
                p = 0
            End If

            g.FillRectangle(Brushes.Red, offsx, y + 3, perc, 10)
            g.DrawLine(Pens.Blue, offsx + p, y + 3, offsx + p, y + 12)

            g.DrawString(instances(c).InitialSize, font, solidBrush, offsx + maxwid + 6 + 30, y, sf)
            g.DrawString(instances(c).MaximumSize, font, solidBrush, offsx + maxwid + 6 + 60, y, sf)
            g.DrawString(instances(c).CurrentSize, font, solidBrush, offsx + maxwid + 6 + 90, y, sf)
            g.DrawString(instances(c).CurrentUsage, font, solidBrush, offsx + maxwid + 6 + 120, y, sf)
            g.DrawString(instances(c).PeakUsage, font, solidBrush, offsx + maxwid + 6 + 150, y, sf)

            ' Totals accumulate only size, usage and peak; Min and Max have no total.
            te = te + instances(c).CurrentSize
            tc = tc + instances(c).CurrentUsage
            tp = tp + instances(c).PeakUsage

        Next

        ' Two pixels below where the next row would start, which leaves room for the separator
        ' drawn at y+1.
        y = 14 + 12 * instancecount

        g.DrawString(te, font, solidBrush, offsx + maxwid + 6 + 90, y, sf)
        g.DrawString(tc, font, solidBrush, offsx + maxwid + 6 + 120, y, sf)
        g.DrawString(tp, font, solidBrush, offsx + maxwid + 6 + 150, y, sf)

        g.DrawLine(Pens.Black, 1, y + 1, offsx + maxwid + 6 + 160, y + 1)

        g.FillRectangle(Brushes.LightGray, offsx, y + 3, maxwid, 10)

        ' The totals bar uses the same scale, applied to all files combined.
        If te <> 0 Then
            perc = CInt(tc / te * 100)
            p = CInt(tp / te * 100)
        Else
            perc = 0
            p = 0
        End If

        g.FillRectangle(Brushes.Red, offsx, y + 3, perc, 10)
        g.DrawLine(Pens.Blue, offsx + p, y + 3, offsx + p, y + 12)

        sf.Dispose()
        solidBrush.Dispose()
        font.Dispose()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        GetPageFileInfo()
        Refresh()
    End Sub
End Class
