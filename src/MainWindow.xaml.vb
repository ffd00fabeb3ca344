Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input
Imports System.Runtime.InteropServices

Class MainWindow
    Inherits System.Windows.Window
    Private WithEvents MyTimer As New System.Windows.Threading.DispatcherTimer()

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try

            FRM_Main.Title = FRM_Main.Title & " (" & Assembly.GetExecutingAssembly.GetName.Version.ToString & ")"

            FRM_Main.Activate()

            ' TimeSpan(200) is 200 ticks, about 20 microseconds, so the first tick follows the
            ' load almost at once. The startup work runs from the tick so the window already
            ' exists.
            MyTimer.Interval = New TimeSpan(200)
            MyTimer.Start()

        Catch
        End Try
    End Sub
    Private Sub MyTimer_Tick(sender As Object, e As EventArgs) Handles MyTimer.Tick
        Try
            ' Command() holds only the arguments after the program name, so it is empty for a
            ' plain start. Without arguments, the app folder fills both boxes when it holds any
            ' .ass file. Nothing is converted until Start is pressed.
            If Command() = "" Then
                'application  was not started with parameters taking app folder as processdir
                Dim strfiles() As String = Directory.GetFiles(
                    Directory.GetParent(Assembly.GetExecutingAssembly.Location).ToString)
                'we are going here to check for ASS files and using the app folder as source and target path
                For Each ass As String In strfiles
                    If Path.GetExtension(ass).ToUpper = ".ASS" Then
                        txt_source.Text = Directory.GetParent(Assembly.GetExecutingAssembly.Location).ToString
                        txt_target.Text = Directory.GetParent(Assembly.GetExecutingAssembly.Location).ToString
                    End If
                Next
            Else
                'application  was  started with parameters
                Dim args As String = Command()
                Dim param_source As String = ""
                Dim param_target As String = ""
                'searching for /SOURCE=
                If args.Contains("/SOURCE=") Then
                    'searching for /TARGET=
                    If args.Contains("/TARGET=") Then
                        ' Splitting on "/" expects /SOURCE=... then /TARGET=... in that order. For
                        ' "/SOURCE=C:\in /TARGET=C:\out" the parts are "", "SOURCE=C:\in " and
                        ' "TARGET=C:\out", and index 1 is taken as the source.
                        param_source = Split(args, "/")(1)
                        param_target = Split(args, "/")(2)
                        param_source = Replace(param_source, "SOURCE=", "").Trim
                        param_target = Replace(param_target, "TARGET=", "").Trim
                        txt_source.Text = param_source
                        txt_target.Text = param_target
                        'show the window
                        Show()
                        'disable gui elemenst
                        btn_start.IsEnabled = False
                        btn_get_source.IsEnabled = False
                        btn_set_target.IsEnabled = False
                        ' The conversion blocks the UI thread, so pending messages are pumped
                        ' first to let the window paint.
                        System.Windows.Forms.Application.DoEvents()
                        ' Runs the conversion synchronously, and the application shuts down about
                        ' 600 ms after it returns. A message box raised during the run still waits
                        ' for the user first.
                        Button_Click_3(Me, Nothing)
                        For i As Integer = 0 To 5
                            System.Threading.Thread.Sleep(100)
                            System.Windows.Forms.Application.DoEvents()
                        Next
                        Button_Click(Me, Nothing)
                    Else
                        ' With only /SOURCE= the output goes to the source folder. Without
                        ' /SOURCE= nothing happens.
                        param_source = Replace(args, "/SOURCE=", "").Trim
                        param_target = param_source
                        txt_source.Text = param_source
                        txt_target.Text = param_target
                        'show the window
                        Show()
                        'disable gui elemenst
                        btn_start.IsEnabled = False
                        btn_get_source.IsEnabled = False
                        btn_set_target.IsEnabled = False
                        System.Windows.Forms.Application.DoEvents()
                        Button_Click_3(Me, Nothing)
                        For i As Integer = 0 To 5
                            System.Threading.Thread.Sleep(100)
                            System.Windows.Forms.Application.DoEvents()
                        Next
                        Button_Click(Me, Nothing)
                    End If
                End If
            End If
        Catch
        End Try
        ' Stopping outside the Try makes the tick handler run exactly once, even after an
        ' exception.
        MyTimer.Stop()
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub

    ''' <summary>
    ''' Only a non-empty selection is taken, and the target box is filled too only while it is still
    ''' empty.
    ''' </summary>
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Try
            Dim FinDialog As New System.Windows.Forms.FolderBrowserDialog
            With FinDialog
                .ShowDialog()
                If Not .SelectedPath = "" Then
                    txt_source.Text = .SelectedPath
                    If txt_target.Text = "" Then
                        txt_target.Text = .SelectedPath
                    End If
                End If
            End With
        Catch
        End Try
    End Sub
    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        Try
            Dim FinDialog As New System.Windows.Forms.FolderBrowserDialog
            With FinDialog
                .ShowDialog()
                If Not .SelectedPath = "" Then
                    txt_target.Text = .SelectedPath
                End If
            End With
        Catch
        End Try
    End Sub

    Private Sub MainWindow_Drop(sender As Object, e As System.Windows.DragEventArgs) Handles MyBase.Drop
        Try
            ' The drop side is found by comparing the screen mouse position with each box's screen
            ' rectangle. Box sizes are in WPF units and are scaled to pixels to match
            ' MousePosition. Points on the exact border match neither box.
            Dim src_topleft As System.Windows.Point = txt_source.PointToScreen(New System.Windows.Point(0, 0))
            Dim targ_topleft As System.Windows.Point = txt_target.PointToScreen(New System.Windows.Point(0, 0))
            Dim X1 As Double = src_topleft.X
            Dim Y1 As Double = src_topleft.Y
            Dim X2 As Double = X1 + pointsToPixels(txt_source.ActualWidth, "x")
            Dim Y2 As Double = Y1 + pointsToPixels(txt_source.ActualHeight, "y")
            Dim X3 As Double = targ_topleft.X
            Dim Y3 As Double = targ_topleft.Y
            Dim X4 As Double = X3 + pointsToPixels(txt_target.ActualWidth, "x")
            Dim Y4 As Double = Y3 + pointsToPixels(txt_target.ActualHeight, "y")
            Dim mx As Integer = System.Windows.Forms.Control.MousePosition.X
            Dim my As Integer = System.Windows.Forms.Control.MousePosition.Y
            If e.Data.GetDataPresent(System.Windows.Forms.DataFormats.FileDrop) Then
                Dim FileList As String() =
                     e.Data.GetData(System.Windows.Forms.DataFormats.FileDrop, False)

                ' Only the first dropped item counts. A file is replaced by its folder, and a
                ' folder is used as is.
                Dim dropped_path As String = ""
                'detect only the first dropped object
                dropped_path = FileList(0)
                If System.IO.File.Exists(dropped_path) Then
                    'for every SINGLE file, get the parent directory
                    dropped_path = System.IO.Path.GetDirectoryName(dropped_path)
                End If
                'source
                If mx > X1 And mx < X2 Then
                    If my > Y1 And my < Y2 Then
                        ' Dropping on the source box also fills an empty target box.
                        txt_source.Text = dropped_path
                        If txt_target.Text = "" Then
                            txt_target.Text = dropped_path
                        End If

                    End If
                End If

                'target
                If mx > X3 And mx < X4 Then
                    If my > Y3 And my < Y4 Then
                        txt_target.Text = dropped_path
                    End If
                End If
            End If

        Catch
        End Try
        Try
            'enable hit testing for all TextBox Controls
            txt_source.IsHitTestVisible = True
            txt_target.IsHitTestVisible = True
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Scales a WPF size by the ratio of the primary screen's working area in pixels to the same
    ''' area in WPF units. At 1920 pixels over 1280 units, 100 becomes 150. On any error the input
    ''' is returned unchanged.
    ''' </summary>
    Private Function pointsToPixels(ByVal wpfpoints As Double, ByVal wpfdirection As String) As Double
        'the size definitions in WPF are create with points and must be recalculated
        'to work with pixels of the used screen generated with .NET framework
        Dim result As Double = wpfpoints
        Try
            If wpfdirection = "x" Then
                result = wpfpoints * System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width /
                    System.Windows.SystemParameters.WorkArea.Width
            Else
                result = wpfpoints * System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height /
                    System.Windows.SystemParameters.WorkArea.Height
            End If
        Catch
        End Try
        Return result
    End Function

    ''' <summary>
    ''' With hit testing off, drags over the boxes reach the window's Drop handler. Drop and MouseUp
    ''' turn it back on.
    ''' </summary>
    Private Sub MainWindow_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        Try
            txt_source.IsHitTestVisible = False
            txt_target.IsHitTestVisible = False
        Catch
        End Try
    End Sub
    Private Sub MainWindow_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseUp
        txt_source.IsHitTestVisible = True
        txt_target.IsHitTestVisible = True
    End Sub

    ''' <summary>
    ''' Converts every .ass file of the source folder on the UI thread, with DoEvents keeping the
    ''' progress bars painted. Controls are disabled during the run and enabled again even after an
    ''' error.
    ''' </summary>
    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)

        FRM_Main.IsEnabled = False
        btn_start.IsEnabled = False
        btn_get_source.IsEnabled = False
        btn_set_target.IsEnabled = False

        Dim count_asswork As Integer = 0
        Dim Error_detected As Boolean = False

        Try
            If Directory.Exists(txt_source.Text) Then
                'directory esists
                If txt_target.Text = "" Then txt_target.Text = Path.GetFullPath(txt_source.Text)

                ' On Windows a three-letter extension pattern also matches longer extensions that
                ' begin with .ass.
                progress_dir.Maximum = Directory.GetFiles(txt_source.Text, "*.ass").Count
                progress_dir.Value = 0
                System.Windows.Forms.Application.DoEvents()
                For Each assfile As String In Directory.GetFiles(txt_source.Text, "*.ass")
                    ' This check ignores case, like the pattern does on Windows.
                    If assfile.ToUpper.Contains(".ASS") Then
                        progress_dir.Value += 1
                        count_asswork += 1
                        If Not assfile = "" Then
                            If File.Exists(assfile) Then
                                'the current ass-Filename was loaded by /Drop or /Get
                                Dim content As String = ""
                                Dim content_new As String = ""
                                Dim Col As New Collection
                                Dim outstring As New Text.StringBuilder
                                Dim str_nr As String = "0"
                                content = File.ReadAllText(assfile)
                                ' Lines are split on CRLF only; a file with other line endings is
                                ' treated as one line.
                                progress_file.Maximum = Split(content, vbCrLf).Count
                                progress_file.Value = 0
                                System.Windows.Forms.Application.DoEvents()
                                For Each zeile As String In Split(content, vbCrLf)
                                    progress_file.Value += 1
                                    System.Windows.Forms.Application.DoEvents()
                                    ' Only lines containing "Dialogue:" become entries; all others
                                    ' produce nothing.
                                    If zeile.Contains("Dialogue:") Then
                                        'look for 9 commas!
                                        Dim str_start As String = ""
                                        Dim str_ende As String = ""
                                        Dim str_text As String = ""
                                        Col = New Collection
                                        Dim co As Integer = 0
                                        Dim text_fields = ""
                                        ' The first nine comma fields are the fixed fields.
                                        ' Everything after them is the text, joined back with
                                        ' commas because the text may contain them. "Dialogue:
                                        ' 0,0:00:01.00,0:00:03.50,Default,,0,0,0,,Hi, you" gives
                                        ' the text "Hi, you".
                                        For Each v As String In Split(zeile, ",")
                                            co += 1
                                            If co <= 9 Then
                                                'rest of entry
                                                Col.Add(v)
                                            Else
                                                'text detected
                                                text_fields = text_fields & v & ","
                                            End If
                                        Next
                                        ' With fewer than ten fields text_fields is empty, so
                                        ' Substring throws and the outer Catch ends the whole run.
                                        Col.Add(text_fields.Substring(0, text_fields.Length - 1))
                                        ' Collection is 1-based: item 2 is the start, 3 the end,
                                        ' 10 the text.
                                        If Col.Count > 8 Then
                                            'get the times
                                            str_start = CStr(Col(2)) 'wegwerfen: "1:55:06.88"
                                            str_ende = CStr(Col(3))
                                            'enthält zum start eine 0 zuviel!!!, get the text!
                                            str_text = CStr(Col(10))
                                            ' Entries with an empty text field get no number and
                                            ' are not written.
                                            If Not str_text = "" Then
                                                'replace the point by comma
                                                str_start = "0" & str_start.Replace(".", ",") & "0"
                                                str_ende = "0" & str_ende.Replace(".", ",") & "0"
                                                'strip special {XXX} to achieve nothing
                                                If str_text.Contains("{") Then
                                                    Dim strip_new As String = ""
                                                    Dim stripper As Boolean = False
                                                    ' Everything from "{" to the next "}" is dropped,
                                                    ' both braces included. An unclosed "{" drops the
                                                    ' rest of the text.
                                                    For i As Integer = 0 To str_text.Length - 1
                                                        If str_text.Substring(i, 1) = "{" Then
                                                            stripper = True
                                                        Else
                                                            If str_text.Substring(i, 1) = "}" Then
                                                                stripper = False
                                                            Else
                                                                If stripper = False Then
                                                                    strip_new = strip_new & str_text.Substring(i, 1)
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                    str_text = strip_new
                                                End If
                                                ' If stripping leaves nothing, the entry is still
                                                ' numbered and written with an empty text line.
                                                If Not str_text = "" Then
                                                    'if the new lines exists
                                                    If str_text.ToUpper.Contains("\N") Then
                                                        'if \N +" " than removes a white space
                                                        str_text = Replace(str_text, "\N ", "\N", 1, -1, CompareMethod.Text)
                                                        ' CompareMethod.Text matches lowercase \n as well,
                                                        ' so both break codes become CRLF. Text with break
                                                        ' codes is never rewrapped.
                                                        str_text = Replace(str_text, "\N", vbCrLf, 1, -1, CompareMethod.Text)
                                                        ' One pass only, so three spaces shrink to two.
                                                        str_text = Replace(str_text, "  ", " ", 1, -1, CompareMethod.Text)
                                                    Else
                                                        'build new lines
                                                        If str_text.Length > 50 Then
                                                            'Build new lines by awared words, not after 50 chars
                                                            Dim str_lines As New List(Of String)
                                                            Dim check As String = str_text
                                                            Dim split As String = ""
                                                            Dim max As Integer = 50 'default, maybe there is no space in the string
                                                            ' Each pass cuts at the last space within the next
                                                            ' 50 characters. A 60-character text whose last
                                                            ' space among its first 50 is at index 45 gives a
                                                            ' 45-character line and a 14-character line.
                                                            While check.Length > 50
                                                                If check.StartsWith(" ") Then
                                                                    check = check.Substring(1)
                                                                End If
                                                                split = check.Substring(0, 50)
                                                                max = 50 'the default, maybe there is no space in the string
                                                                max = find_space(split)
                                                                'max is now the position of a space or 50 if there is no space
                                                                str_lines.Add(split.Substring(0, max))
                                                                check = check.Substring(max)
                                                            End While
                                                            'here is the 50+ rest of text
                                                            If check.StartsWith(" ") Then
                                                                check = check.Substring(1)
                                                            End If
                                                            str_lines.Add(check)
                                                            str_text = ""
                                                            ' Every wrapped line ends in CRLF, the last one
                                                            ' included, so a wrapped entry is followed by one
                                                            ' more blank line than others.
                                                            For Each strx As String In str_lines
                                                                str_text = str_text & strx & vbCrLf
                                                            Next
                                                        End If
                                                    End If
                                                End If
                                                If str_text.Contains("{") Then
                                                    Dim strip_new As String = ""
                                                    Dim stripper As Boolean = False
                                                    For i As Integer = 0 To str_text.Length - 1
                                                        If str_text.Substring(i, 1) = "{" Then
                                                            stripper = True
                                                        Else
                                                            If str_text.Substring(i, 1) = "}" Then
                                                                stripper = False
                                                            Else
                                                                If stripper = False Then
                                                                    strip_new = strip_new & str_text.Substring(i, 1)
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                    str_text = strip_new
                                                End If
                                                'create numbers
                                                str_nr = CStr(CDbl(str_nr) + 1)
                                                'fill StringBuilder, add text to build the entry
                                                outstring.Append(str_nr & vbCrLf)
                                                ' str_nr starts at 0 for each file, so numbering
                                                ' restarts at 1 in every output.
                                                outstring.Append(str_start & " --> " & str_ende & vbCrLf & str_text & vbCrLf & vbCrLf)
                                            End If
                                        End If
                                    End If
                                Next
                                ' The pause of about 550 ms per file keeps the finished bar
                                ' visible.
                                progress_file.Value = progress_file.Maximum
                                For i As Integer = 0 To 10
                                    System.Threading.Thread.Sleep(50)
                                    System.Windows.Forms.Application.DoEvents()
                                Next
                                ' A file without usable Dialogue lines produces no output file.
                                If outstring.Length > 0 Then
                                    content_new = outstring.ToString
                                    Dim srt_name As String = Replace(Path.GetFileName(assfile), ".ass", ".srt", 1, -1, CompareMethod.Text)
                                    'testing the new targetpath
                                    If Not txt_target.Text = "" Then
                                        ' The output name replaces every ".ass" of the file name
                                        ' with ".srt", in any case. A missing target
                                        ' folder is not created; the file is written beside the
                                        ' source instead. WriteAllText overwrites an existing
                                        ' file, and Encoding.UTF8 writes a byte order mark.
                                        If Directory.Exists(txt_target.Text) Then
                                            'testing successfull
                                            File.WriteAllText(txt_target.Text & "\" & srt_name, content_new, System.Text.Encoding.UTF8)
                                        Else
                                            'use original path
                                            File.WriteAllText(Path.Combine(Path.GetDirectoryName(assfile), srt_name), content_new, System.Text.Encoding.UTF8)
                                        End If
                                    Else
                                        'use original path
                                        File.WriteAllText(Path.Combine(Path.GetDirectoryName(assfile), srt_name), content_new, System.Text.Encoding.UTF8)
                                    End If
                                End If
                            End If
                        End If
                    End If

                Next
            Else
                Error_detected = True
                MsgBox("Directory is missing!")
            End If
            ' count_asswork counts files that passed the name check, not files that produced
            ' output.
            If count_asswork = 0 And Error_detected = False Then
                Error_detected = True
                MsgBox("Directory contains no ASS files!")
            End If
        Catch ex As Exception
            Error_detected = True
            ' One failing file ends the loop, so later files are not converted.
            MsgBox("ERROR" & vbCrLf & "in function CONVERT ASS" & vbCrLf & ex.Message)
        End Try
        'pause to show 'finished'
        For i As Integer = 0 To 5
            System.Threading.Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()
        Next

        FRM_Main.IsEnabled = True
        btn_start.IsEnabled = True
        btn_get_source.IsEnabled = True
        btn_set_target.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Returns the index of the last space among the first 50 characters, or 50 when there is none.
    ''' The caller always passes exactly 50 characters. A shorter string throws on the first
    ''' Substring and also yields 50.
    ''' </summary>
    Private Function find_space(ByVal str_text As String) As Integer
        'search for a space, from pos 49 to 0,
        'default is the max pos 50, for no found space found or return position of space
        Dim result As Integer = 50
        'step 1: get the 49th char of the 50 text by using substring to avoid error?
        Try
            For i As Integer = 49 To 0 Step -1
                If str_text.Substring(i, 1) = " " Then
                    result = i
                    Exit For
                End If
            Next
        Catch

        End Try
        Return result
    End Function

End Class
