''' <summary>
''' Holds one download's stored fields, and exposes read-only text properties that are worked out
''' from those fields each time they are read.
''' </summary>
Public Class DownloadItem
    Public Property Id As Long
    Public Property Url As String = String.Empty
    Public Property FileName As String = String.Empty
    Public Property OutputFolder As String = String.Empty
    Public Property Status As DownloadStatus
    ''' <summary>
    ''' Nothing means the size is unknown, and TotalText then shows "Unknown" instead of a byte
    ''' count.
    ''' </summary>
    Public Property TotalBytes As Long?
    Public Property DownloadedBytes As Long
    Public Property Progress As Double
    Public Property SupportsResume As Boolean
    Public Property Segments As Integer = 1
    Public Property ScheduledAt As DateTime?
    Public Property ErrorMessage As String = String.Empty
    Public Property CreatedAt As DateTime = DateTime.UtcNow
    Public Property UpdatedAt As DateTime = DateTime.UtcNow

    Public ReadOnly Property StatusText As String
        Get
            ' Enum.GetName returns Nothing when Status holds a value that is not a defined
            ' DownloadStatus member.
            Return [Enum].GetName(GetType(DownloadStatus), Status)
        End Get
    End Property

    Public ReadOnly Property ProgressText As String
        Get
            ' Progress is shown to two decimals and is not clamped, so 42.5 becomes "42.50%" and
            ' values above 100 pass through.
            Return $"{Progress:0.00}%"
        End Get
    End Property

    Public ReadOnly Property DownloadedText As String
        Get
            Return FormatBytes(DownloadedBytes)
        End Get
    End Property

    Public ReadOnly Property TotalText As String
        Get
            If TotalBytes.HasValue Then
                Return FormatBytes(TotalBytes.Value)
            End If
            Return "Unknown"
        End Get
    End Property

    Public ReadOnly Property ResumeText As String
        Get
            Return If(SupportsResume, "Yes", "No")
        End Get
    End Property

    Public ReadOnly Property ScheduledText As String
        Get
            If ScheduledAt IsNot Nothing Then
                ' ToLocalTime treats Utc and Unspecified kinds as UTC, so a scheduled time should
                ' be kept in UTC, like the CreatedAt default.
                Return ScheduledAt.Value.ToLocalTime().ToString("yyyy-MM-dd HH:mm")
            End If
            Return "-"
        End Get
    End Property

    Public ReadOnly Property DestinationPath As String
        Get
            Return System.IO.Path.Combine(OutputFolder, FileName)
        End Get
    End Property

    ''' <summary>
    ''' Divides by 1024 until the size drops below 1024 or reaches TB. For example, 1536 gives "1.5
    ''' KB", and 5·1024^5 stops at "5120 TB". Negative input is clamped to "0 B".
    ''' </summary>
    Public Shared Function FormatBytes(value As Long) As String
        Dim units = {"B", "KB", "MB", "GB", "TB"}
        Dim size As Double = Math.Max(value, 0)
        Dim unit = 0
        While size >= 1024 AndAlso unit < units.Length - 1
            size /= 1024
            unit += 1
        End While
        Return $"{size:0.##} {units(unit)}"
    End Function
End Class

Public Class PagedResult(Of T)
    Public Property Items As List(Of T) = New List(Of T)()
    Public Property TotalCount As Integer
    Public Property PageIndex As Integer
    Public Property PageSize As Integer
    ''' <summary>
    ''' Always at least 1, even with no items. For example, 45 items with PageSize 20 gives
    ''' Ceiling(2.25) = 3.
    ''' </summary>
    Public ReadOnly Property TotalPages As Integer
        Get
            ' Returning early keeps a zero or negative PageSize from dividing by zero.
            If PageSize <= 0 Then
                Return 1
            End If
            Return Math.Max(1, CInt(Math.Ceiling(TotalCount / CDbl(PageSize))))
        End Get
    End Property
End Class
