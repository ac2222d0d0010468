''' <summary>
''' Drives a form as a user would: private members through reflection, the message loop pumped
''' on the test's thread, and modal dialogs answered by a Windows Forms timer.
''' </summary>
Public Module Helpers
    Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

    Public Function GetMember(ByVal target As Object, ByVal name As String) As Object
        Dim f = target.GetType().GetField(name, Flags)
        If f IsNot Nothing Then Return f.GetValue(target)
        Return target.GetType().GetProperty(name, Flags).GetValue(target)
    End Function

    Public Sub SetMember(ByVal target As Object, ByVal name As String, ByVal value As Object)
        target.GetType().GetField(name, Flags).SetValue(target, value)
    End Sub

    Public Function CallMember(ByVal target As Object, ByVal name As String, ParamArray args() As Object) As Object
        Try
            Return target.GetType().GetMethod(name, Flags).Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Pumps messages until done() holds; False when the time runs out first.</summary>
    Public Function Pump(ByVal done As Func(Of Boolean), Optional ByVal seconds As Double = 60) As Boolean
        Dim limit = DateTime.Now.AddSeconds(seconds)
        While Not done()
            If DateTime.Now > limit Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        End While
        Return True
    End Function

    ''' <summary>
    ''' Clicks the button showing buttonText on the next form that opens, once, and records the
    ''' texts of that form's controls in the list it returns.
    ''' </summary>
    Public Function Answer(ByVal buttonText As String) As List(Of String)
        Dim seen As New List(Of String)
        Dim known = Application.OpenForms.Cast(Of Form)().ToList()
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                   If known.Contains(f) Then Continue For
                                   Dim all = Descendants(f)
                                   Dim b = all.OfType(Of Button)().FirstOrDefault(Function(c) c.Text.Replace("&", "") = buttonText)
                                   If b Is Nothing Then Continue For
                                   t.Stop()
                                   seen.AddRange(all.Select(Function(c) c.Text))
                                   ' A message box draws its text: it stands in a field of the form.
                                   seen.AddRange(f.GetType().GetFields(Flags).Where(Function(x) x.FieldType Is GetType(String)).Select(Function(x) CStr(x.GetValue(f))))
                                   b.PerformClick()
                                   Exit For
                               Next
                           End Sub
        t.Start()
        Return seen
    End Function

    Private Function Descendants(ByVal c As Control) As List(Of Control)
        Dim all As New List(Of Control)
        For Each child As Control In c.Controls
            all.Add(child)
            all.AddRange(Descendants(child))
        Next
        Return all
    End Function

    ''' <summary>
    ''' Starts a program's exe in an AppDomain of its own, where it is the entry assembly, opens
    ''' Help > About, returns the About form's texts and leaves by File > Exit. Returns once the
    ''' program has ended.
    ''' </summary>
    Public Function RunAboutAndExit(ByVal exe As String) As String
        Dim dir = Path.GetDirectoryName(GetType(Helpers).Assembly.Location)
        Dim domain = AppDomain.CreateDomain(exe, Nothing, New AppDomainSetup With {.ApplicationBase = dir})
        Try
            domain.DoCallBack(AddressOf WatchProgram)
            domain.ExecuteAssembly(Path.Combine(dir, exe))
            Return CStr(domain.GetData("about"))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    Private Sub WatchProgram()
        Dim watcher As New Threading.Thread(
            Sub()
                Dim main As Form = Nothing
                While main Is Nothing
                    Threading.Thread.Sleep(100)
                    main = Application.OpenForms.Cast(Of Form)().FirstOrDefault()
                End While
                Dim item = Function(name As String) DirectCast(GetMember(main, name), ToolStripMenuItem)
                main.BeginInvoke(New Action(Sub() item("AboutToolStripMenuItem").PerformClick()))
                Dim about As Form = Nothing
                While about Is Nothing
                    Threading.Thread.Sleep(100)
                    about = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = "AboutForm")
                End While
                main.BeginInvoke(New Action(Sub()
                                                AppDomain.CurrentDomain.SetData("about", String.Join("|", Descendants(about).Select(Function(c) c.Text)))
                                                about.Close()
                                            End Sub))
                While Application.OpenForms.Count > 1
                    Threading.Thread.Sleep(100)
                End While
                main.BeginInvoke(New Action(Sub() item("ExitToolStripMenuItem").PerformClick()))
            End Sub)
        watcher.IsBackground = True
        watcher.Start()
    End Sub

    Public Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Return dir
    End Function
End Module
