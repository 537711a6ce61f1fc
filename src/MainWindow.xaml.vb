' Counts how often each byte value 0–255 occurs in a user-chosen file and draws the counts as a
' histogram of vertical lines. Choosing a file sets FileForAnalyze, which queues a redraw on the
' dispatcher; the click handler then fills ByteCounts and MaxHistoValue. Because the redraw is
' only queued, it runs after both are set. Toggling IsLog queues a redraw of the same counts.
' Moving the mouse over the plot maps its X position back to a byte value and reports that byte's
' count in Status.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Public Partial Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged

#Region "Properties"
    Public Property FileForAnalyze As FileInfo
        Get
            Return _fileForAnalyze
        End Get
        Set(value As FileInfo)
            ' This is a reference comparison, so a new FileInfo for the same path still triggers a
            ' redraw.
            If value Is _fileForAnalyze Then Return
            Me._fileForAnalyze = value
            NotifyPropertyChanged("FileForAnalyze")
            If value IsNot Nothing
                BeginDrawing
            End If
        End Set
    End Property
    Private _fileForAnalyze As FileInfo

    Public Property IsLog As Boolean
        Get
            Return _isLog
        End Get
        Set(value As Boolean)
            If _isLog = value Then Return
            _isLog = value
            BeginDrawing
            NotifyPropertyChanged("IsLog")
        End Set
    End Property
	Private _isLog As Boolean = False

    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            ' Option Compare Text makes this comparison ignore case, so a message that differs
            ' only in case raises no notification.
            If _status = value Then Return
            _status = value
            NotifyPropertyChanged("Status")
        End Set
    End Property
	Private _status As String = String.Empty
	
	
	''' <summary>
	''' Indexed by byte value. It is replaced wholesale after each read and raises no change
	''' notification.
	''' </summary>
	Public Property ByteCounts As Integer() = New Integer(255) {}
	
	
	Public Property MaxHistoValue As Integer 
		Get
			Return _maxHistoValue
		End Get
		Set(value As Integer)
			If _maxHistoValue = value Then Return
			_maxHistoValue = value
			NotifyPropertyChanged("MaxHistoValue")
		End Set
	End Property
	Private _maxHistoValue As Integer
	
	
	Public Property ByteValue As Integer
		Get
			Return _byteValue
		End Get
		Set(value As Integer)
			If _byteValue = value Then Return
			_byteValue = value
			NotifyPropertyChanged("ByteValue")
		End Set
	End Property
	Private _byteValue As Integer = 0
	
	Public Property ByteCount As Integer
		Get
			Return _byteCount
		End Get
		Set(value As Integer)
			If _byteCount = value Then Return
			_byteCount = value
			NotifyPropertyChanged("ByteCount")
		End Set
	End Property
	Private _byteCount As Integer = 0
#End Region

#Region "Event handlers"

	Private Sub MenuItem_Click_1(sender As Object, e As RoutedEventArgs)
		Dim dialog = New Microsoft.Win32.OpenFileDialog
		dialog.DefaultExt = ".exe"
		dialog.Filter = "Executable files (.exe)|*.exe|All files|*.*"
		dialog.Title = "Analyze file..."

		If dialog.ShowDialog Then
			Me.FileForAnalyze = New FileInfo(dialog.FileName)
			Me.Title = String.Format("Histogram: {0}", FileForAnalyze.Name)
			ByteCounts = Histogram()
			' An empty file leaves every count at zero, so this is 0 and every line collapses onto
			' the baseline.
			Me.MaxHistoValue = ByteCounts.Max
		Else
			Status = String.Empty
		End If
	End Sub
	
	Private Function Histogram() As Integer()
		Dim res(255) As Integer
		Try
			Using stream = New FileStream(FileForAnalyze.FullName, FileMode.Open, FileAccess.Read)
				Dim bt As Integer = stream.ReadByte
				' ReadByte returns 0 to 255, or -1 at the end of the stream, so every index fits
				' the 256-slot array.
				While bt >= 0
					res(bt) += 1
					bt = stream.ReadByte
				End While 
			End Using 
		Catch ex As Exception
			Status = ex.Message
		End Try
		' If the read fails, the status shows why, and the counts gathered up to that point are
		' returned, all zeros if the file never opened.
		Return res
	End Function
	
#End Region

#Region "Threading"

	Private Delegate Sub DrawCallback()

	Private Sub BeginDrawing
		' With no file chosen, toggling the log scale only clears the status and draws nothing.
		If FileForAnalyze is Nothing then
			Status = String.Empty
			return
		End If
		me.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New DrawCallback(AddressOf DoDrawing))
	End Sub
	
	Private _lock As New Object 
	Private _histGeometry As New GeometryGroup
	Private Sub DoDrawing
		' Redraws share and rebuild the single _histGeometry, so they are serialized here.
		SyncLock _lock
			DrawHistogram
		End SyncLock
	End Sub
	
	Private Sub DrawHistogram
		Dim i As Integer 
		Dim bt As Double 
		Dim p1 As Point 
		Dim p2 As Point 
		_histGeometry.Children.Clear()
		For i = 0 To ByteCounts.Length - 1
			If IsLog then
				bt = Math.Log(ByteCounts(i) + 1)
			Else
				bt = ByteCounts(i)
			End If
			' Y grows downward, so each line rises from the baseline at MaxHistoValue by the bar's
			' height. For example, with a maximum of 1000 and a count of 400, the line runs from y
			' 1000 to y 600. In log mode the height is ln(401) ≈ 6, so the line ends near y 994.
			bt = MaxHistoValue - bt
			p1 = new Point(i, bt)
			p2 = new point(i, MaxHistoValue)
			_histGeometry.Children.Add(New LineGeometry(p2, p1))
		Next
		HistPath.Data = _histGeometry
		HistPath.StrokeThickness = MapLength
	End Sub

#End Region

#Region "Mapping functionality"

	Private Function MapLength As Double
		' The width left after a 20-unit margin and the scrollbar is spread over 270 units. For
		' example, an 830-wide window with a 17-wide scrollbar gives 793 / 270 ≈ 2.94.
		Return  (ActualWidth - 20 - SystemParameters.ScrollWidth) / 270.0
	End Function
	
	Private Sub LineLength(sender As object, e As MouseEventArgs)
		Dim path = CType(sender, Shapes.Path)
		Dim p = e.GetPosition(Me.HistPath)
		' Scales X across the path width to 0–255. For example, X 100 on a 510-wide path gives
		' byte 50. At zero width, the previous ByteValue is kept.
		If path.ActualWidth <> 0 Then ByteValue = CInt(p.X * 255 / path.ActualWidth)
		ByteCount = ByteCounts(ByteValue)
		' X02 prints two hex digits, so byte 50 shows as 32.
		Status = String.Format("Byte value = {0:X02}, bytes count = {1}", ByteValue, ByteCount)
	End Sub
#End Region

	Private Sub NavToGit(sender As Object, e As RoutedEventArgs)
		MessageBox.Show("http://" & "code.example/someone/", "Hist")
	End Sub
	
	Private Sub ToMail(sender As Object, e As RoutedEventArgs)
		' Failures, such as having no handler for mailto, are reported through Status instead of
		' propagating.
		Try
			Process.Start("mailto:someone@mail.example", "")
		Catch ex As Exception
			Status = ex.Message
		End Try
	End Sub
	
#Region "Implementaion of INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub NotifyPropertyChanged(propName As String)
        ' Property names are passed as literal strings, so renaming a property also requires
        ' updating its call here.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

End Class
