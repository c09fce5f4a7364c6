Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports PagefileMon
Imports Xunit

''' <summary>
''' Runs Form1 on page files, a swap table and a PagingFiles list made in a temp folder. The
''' environment variables that point the WMI stand-in at them are process-wide, so the tests that
''' set them stay in this one class.
''' </summary>
Public Class FormTests
    Implements IDisposable

    ReadOnly dir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Dim form As Form1

    Public Sub New()
        IO.Directory.CreateDirectory(dir)
        Environment.SetEnvironmentVariable("WMI_SWAPS", IO.Path.Combine(dir, "swaps"))
        Environment.SetEnvironmentVariable("WMI_PAGINGFILES", Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If form IsNot Nothing Then form.Dispose()
        IO.Directory.Delete(dir, True)
    End Sub

    Private Function PageFile(ByVal name As String, ByVal mb As Integer) As String
        Dim path As String = IO.Path.Combine(dir, name)
        Using fs As New IO.FileStream(path, IO.FileMode.Create)
            fs.SetLength(mb * 1024L * 1024L)
        End Using
        Return path
    End Function

    ''' <summary>
    ''' Writes the swap table, one row per "path sizeMB usedMB", in /proc/swaps' layout and KiB.
    ''' </summary>
    Private Sub WriteSwaps(ByVal ParamArray rows() As String)
        Dim text As String = "Filename Type Size Used Priority" & vbLf
        For Each row As String In rows
            Dim f() As String = row.Split(" "c)
            text &= f(0) & vbTab & "file" & vbTab & CInt(f(1)) * 1024 & vbTab & CInt(f(2)) * 1024 & vbTab & "-2" & vbLf
        Next
        IO.File.WriteAllText(Environment.GetEnvironmentVariable("WMI_SWAPS"), text)
    End Sub

    Private Sub WritePagingFiles(ByVal ParamArray lines() As String)
        Dim path As String = IO.Path.Combine(dir, "paging")
        IO.File.WriteAllLines(path, lines)
        Environment.SetEnvironmentVariable("WMI_PAGINGFILES", path)
    End Sub

    Private Sub ShowForm()
        form = New Form1
        form.Show()
        Application.DoEvents()
    End Sub

    Private Function Field(ByVal name As String) As Object
        Return GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
    End Function

    ''' <summary>
    ''' A row's name and its Min, Max, Cur, Usg and Peak columns.
    ''' </summary>
    Private Function Row(ByVal c As Integer) As Object()
        Dim r As Object = CType(Field("instances"), Array).GetValue(c)
        Return {r.Name, r.InitialSize, r.MaximumSize, r.CurrentSize, r.CurrentUsage, r.PeakUsage}
    End Function

    ''' <summary>
    ''' The red bar's length and the blue line's offset, read from the bar drawn at y.
    ''' </summary>
    Private Function Bar(ByVal y As Integer) As Integer()
        Dim offsx As Integer = CInt(Field("globaloffsx"))
        Using bmp As New Bitmap(form.ClientSize.Width, form.ClientSize.Height)
            form.DrawToBitmap(bmp, New Rectangle(Point.Empty, form.ClientSize))
            Dim red As Integer = 0
            While bmp.GetPixel(offsx + red, y + 5).ToArgb() = Color.Red.ToArgb()
                red += 1
            End While
            Dim blue As Integer = 0
            While blue < 100 AndAlso bmp.GetPixel(offsx + blue, y + 5).ToArgb() <> Color.Blue.ToArgb()
                blue += 1
            End While
            Return {red, blue}
        End Using
    End Function

    Private Sub WaitForRefresh()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < 2000
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    <Fact>
    Public Sub Start_OpensToolWindowSizedToWidestNameAndRows()
        Dim a As String = PageFile("a.sys", 256)
        Dim b As String = PageFile("a-longer-name.sys", 256)
        WriteSwaps(a & " 256 0", b & " 256 0")

        ShowForm()

        Dim nameWidth As Single = form.CreateGraphics().MeasureString(b, New Font("Courier New", 8)).Width
        Assert.Equal("Page File Monitor", form.Text)
        Assert.Equal(New Size(CInt(nameWidth + 5) + 100 + 162, 24 + 12 * 3), form.ClientSize)
    End Sub

    <Fact>
    Public Sub Settings_GiveMinAndMax_FileLengthGivesCur_BarsAndTotals()
        Dim a As String = PageFile("a.sys", 256)
        Dim b As String = PageFile("b.sys", 512)
        WriteSwaps(a & " 256 64", b & " 768 256")
        WritePagingFiles(a & " 256 1024", b & " 512 2048")

        ShowForm()

        Assert.Equal({a, 256, 1024, 256, 64, 64}, Row(0))
        Assert.Equal({b, 512, 2048, 512, 256, 256}, Row(1))
        Assert.Equal({25, 25}, Bar(12))
        Assert.Equal({50, 50}, Bar(24))
        ' Totals: 320 of 768 MB in use.
        Assert.Equal({42, 42}, Bar(14 + 12 * 2))
    End Sub

    <Fact>
    Public Sub NoSettings_UsageRowsGiveNamesAndAllocatedSizeAsMinAndMax()
        Dim a As String = PageFile("a.sys", 1024)
        WriteSwaps(a & " 768 0")

        ShowForm()

        Assert.Equal({a, 768, 768, 1024, 0, 0}, Row(0))
    End Sub

    <Fact>
    Public Sub Timer_RefreshesUsageAndKeepsPeak()
        Dim a As String = PageFile("a.sys", 1024)
        WriteSwaps(a & " 1024 512")
        ShowForm()

        ' Usage falls to nothing: the red bar goes, the peak line stays.
        WriteSwaps(a & " 1024 0")
        WaitForRefresh()

        Assert.Equal({a, 1024, 1024, 1024, 0, 512}, Row(0))
        Assert.Equal({0, 50}, Bar(12))
    End Sub

    <Fact>
    Public Sub SixRows_WholeTotalsBarInsideWindow()
        Dim rows(5) As String
        For c As Integer = 0 To 5
            rows(c) = PageFile(c & ".sys", 256 * (c + 1)) & " " & 256 * (c + 1) & " 0"
        Next
        WriteSwaps(rows)

        ShowForm()

        ' The totals bar is drawn from y + 3 to y + 12.
        Assert.True(14 + 12 * 6 + 12 < form.ClientSize.Height)
    End Sub
End Class
