''' <summary>
''' Runs test code on one thread that owns every window, as the program's UI thread does, and
''' answers the dialogs the program opens.
''' </summary>
Public Module Ui
    Private ReadOnly Work As New System.Collections.Concurrent.BlockingCollection(Of Action)
    Private ReadOnly UiThread As Thread = StartUiThread()
    Private Const Hidden = System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance

    Private Function StartUiThread() As Thread
        Dim t As New Thread(Sub()
                                Dim job As Action = Nothing
                                Do
                                    If Work.TryTake(job, 20) Then job()
                                    Application.DoEvents()
                                Loop
                            End Sub)
        t.IsBackground = True
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Return t
    End Function

    Public Sub Run(ByVal body As Action)
        Dim failure As Exception = Nothing
        Using done As New ManualResetEventSlim
            Work.Add(Sub()
                         Try
                             body()
                         Catch ex As Exception
                             failure = ex
                         End Try
                         done.Set()
                     End Sub)
            Assert.True(done.Wait(60000), "UI work timed out")
        End Using
        If failure IsNot Nothing Then System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>
    ''' A new main form, shown as the program shows it.
    ''' </summary>
    Public Function NewMainForm() As QuaraVia.Form1
        QuaraVia.My.MyProject.Forms.Form1 = Nothing
        Dim f As QuaraVia.Form1 = QuaraVia.My.MyProject.Forms.Form1
        f.Show()
        Return f
    End Function

    ''' <summary>
    ''' Closes the program's windows as a user does: a connected one sends the board to run mode
    ''' and closes its link, which ends its TCP receive chain.
    ''' </summary>
    Public Sub CloseMainForms()
        Run(Sub()
                For Each f In Application.OpenForms.OfType(Of QuaraVia.Form1).ToArray()
                    f.Close()
                Next
            End Sub)
    End Sub

    Public Function DataFile(ByVal name As String) As String
        Return Path.Combine(QuaraVia.My.MyProject.Application.Info.DirectoryPath, name)
    End Function

    ''' <summary>
    ''' Runs body while answering every dialog it opens: a message box with the button named Reply,
    ''' a file dialog with FileName and its Open or Save button. Returns the message texts and file
    ''' filters shown.
    ''' </summary>
    Public Function Answering(ByVal Reply As String, ByVal FileName As String, ByVal body As Action) As List(Of String)
        Dim shown As New List(Of String)
        Using timer As New System.Windows.Forms.Timer With {.Interval = 300}
            AddHandler timer.Tick, Sub() AnswerDialogs(Reply, FileName, shown)
            timer.Start()
            body()
        End Using
        Return shown
    End Function

    Private Sub AnswerDialogs(ByVal Reply As String, ByVal FileName As String, ByVal shown As List(Of String))
        For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToArray()
            ' A dialog is answered once it is shown, so its modal loop sees the answer.
            If Not dialog.Visible Then Continue For
            Select Case dialog.GetType.Name
                Case "MessageBoxForm"
                    shown.Add(dialog.GetType.GetField("msgbox_text", Hidden).GetValue(dialog))
                    For Each choice As Button In dialog.GetType.GetField("buttons", Hidden).GetValue(dialog)
                        If choice IsNot Nothing AndAlso choice.Text.Replace("&", "") = Reply Then choice.PerformClick()
                    Next
                Case "DialogForm"
                    Dim owner As FileDialog = dialog.GetType.GetField("owner", Hidden).GetValue(dialog)
                    shown.Add(owner.Filter)
                    CType(GetType(FileDialog).GetField("fileNameComboBox", Hidden).GetValue(owner), ComboBox).Text = FileName
                    CType(GetType(FileDialog).GetField("openSaveButton", Hidden).GetValue(owner), Button).PerformClick()
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Writes an Intel HEX file; each record is {type, address, data bytes...}.
    ''' </summary>
    Public Function WriteHexFile(ByVal name As String, ByVal ParamArray records()() As Integer) As String
        Dim text As New System.Text.StringBuilder
        For Each record In records
            Dim bytes As New List(Of Integer) From {record.Length - 2, record(1) >> 8, record(1) And &HFF, record(0)}
            bytes.AddRange(record.Skip(2))
            bytes.Add((256 - (bytes.Sum() And &HFF)) And &HFF)
            text.Append(":" & String.Concat(bytes.Select(Function(b) b.ToString("X2"))) & vbCrLf)
        Next
        File.WriteAllText(Path.Combine(Path.GetTempPath(), name), text.ToString())
        Return Path.Combine(Path.GetTempPath(), name)
    End Function
End Module
