' Stands in for Windows Management Instrumentation where the system has none. It answers the two
' page file queries of Form1 from Linux's swap table (/proc/swaps, or the file named by WMI_SWAPS)
' and from a PagingFiles list (the file named by WMI_PAGINGFILES; unset means no settings rows).

Namespace System.Management

    Public Class ManagementScope
        Friend ReadOnly Path As String

        Public Sub New(ByVal path As String)
            Me.Path = path
        End Sub

        ''' <summary>
        ''' Only root\CIMV2, the namespace of the page file classes, is held here.
        ''' </summary>
        Public Sub Connect()
            If Not String.Equals(Path, "root\CIMV2", StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Invalid namespace " & Path)
            End If
        End Sub
    End Class

    Public Class ObjectQuery
        Friend ReadOnly QueryString As String

        Public Sub New(ByVal query As String)
            QueryString = query
        End Sub
    End Class

    Public Class ManagementObject
        Friend ReadOnly Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Properties(name)
            End Get
        End Property
    End Class

    Public Class ManagementObjectCollection
        Implements IDisposable

        Friend ReadOnly Rows As New List(Of ManagementObject)

        Public ReadOnly Property Count As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Public Function GetEnumerator() As List(Of ManagementObject).Enumerator
            Return Rows.GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Rows.Clear()
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Implements IDisposable

        ''' <summary>
        ''' Highest usage in MB read per page file name since the program started.
        ''' </summary>
        Shared peaks As New Dictionary(Of String, Integer)

        Dim query As ObjectQuery

        Public Sub New(ByVal scope As ManagementScope, ByVal query As ObjectQuery)
            Me.query = query
        End Sub

        ''' <summary>
        ''' Nothing to release: the rows are read from files, which are closed after each query.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Select Case query.QueryString.ToLowerInvariant()
                Case "select * from win32_pagefileusage"
                    Return GetUsage()
                Case "select * from win32_pagefilesetting"
                    Return GetSettings()
                Case Else
                    Throw New NotSupportedException("Query not supported: " & query.QueryString)
            End Select
        End Function

        ''' <summary>
        ''' One row per swap area: Filename, Type, Size, Used, Priority, sizes in KiB, below a header.
        ''' </summary>
        Private Function GetUsage() As ManagementObjectCollection
            Dim result As New ManagementObjectCollection
            Dim path As String = Environment.GetEnvironmentVariable("WMI_SWAPS")
            If String.IsNullOrEmpty(path) Then path = "/proc/swaps"

            Dim lines() As String = IO.File.ReadAllLines(path)
            For i As Integer = 1 To lines.Length - 1
                Dim f() As String = Fields(lines(i))
                If f.Length < 4 Then Continue For

                Dim row As New ManagementObject
                Dim usage As Integer = CInt(CLng(f(3)) \ 1024)
                If Not peaks.ContainsKey(f(0)) OrElse peaks(f(0)) < usage Then peaks(f(0)) = usage
                row.Properties("PeakUsage") = peaks(f(0))
                row.Properties("Name") = f(0)
                row.Properties("AllocatedBaseSize") = CInt(CLng(f(2)) \ 1024)
                row.Properties("CurrentUsage") = usage
                result.Rows.Add(row)
            Next
            Return result
        End Function

        ''' <summary>
        ''' One row per line "Name InitialSize MaximumSize" in MB, as in Windows' PagingFiles setting.
        ''' </summary>
        Private Function GetSettings() As ManagementObjectCollection
            Dim result As New ManagementObjectCollection
            Dim path As String = Environment.GetEnvironmentVariable("WMI_PAGINGFILES")
            If String.IsNullOrEmpty(path) Then Return result

            For Each line As String In IO.File.ReadAllLines(path)
                Dim f() As String = Fields(line)
                If f.Length < 3 Then Continue For

                Dim row As New ManagementObject
                row.Properties("Name") = f(0)
                row.Properties("InitialSize") = CInt(f(1))
                row.Properties("MaximumSize") = CInt(f(2))
                result.Rows.Add(row)
            Next
            Return result
        End Function

        Private Shared Function Fields(ByVal line As String) As String()
            Return line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        End Function
    End Class

End Namespace
