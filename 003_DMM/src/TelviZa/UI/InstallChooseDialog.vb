' Lets the user pick the components to install and the target directory. The constructor builds a
' checkbox tree from a fixed program node, one child per subfolder of the Driver folder and one
' child per PDF in the Manual folder; both folders sit next to the running setup executable. The
' AfterCheck and BeforeCheck handlers keep parents and children consistent and stop the program
' node from being unchecked. On closing with OK, an existing target directory is deleted after
' confirmation. SelectedItems then returns backslash paths built from node names, such as
' "Software" or "Driver\x".
Imports System.IO

Namespace TelviZa.UI

    Friend Class InstallChooseDialog

        ''' <summary>
        ''' Verzeichnis des laufenden Setups
        ''' </summary>
        Private ReadOnly Root As String = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)

        ''' <summary>
        ''' Driver and Manual nodes start unchecked because new tree nodes default to unchecked;
        ''' only the program node is pre-checked below.
        ''' </summary>
        Friend Sub New()
            MyBase.New()

            ' Hintergrundbild setzen
            Image = Helper.GetImage("Setup.png")

            ' Steuerelemente zum Formular hinzufügen
            MyBase.Text = App.L("InstallChoose.Title")
            Help = App.L("InstallChoose.Message")
            Controls.AddRange(New Windows.Forms.Control() {tvContent, lblLocation, txtLocation, btnLocation})

            ' Treeview bemaßen
            tvContent.Bounds = New Drawing.Rectangle(Helper.OPadX, Helper.OPadY, CInt(320 * Helper.MulX), CInt(200 * Helper.MulY))
            tvContent.CheckBoxes = True

            ' Beschriftung und Eingabefeld für das Installationsverzeichnis
            lblLocation.Location = New Drawing.Point(Helper.OPadX, tvContent.Bottom + Helper.IPadY)
            lblLocation.AutoSize = True
            txtLocation.Bounds = New Drawing.Rectangle(CInt(110 * Helper.MulX), lblLocation.Top, CInt(190 * Helper.MulX), CInt(21 * Helper.MulY))
            ' The default target is a folder below the Program Files folder of the running
            ' process; the user may type any other path, which InstallLocation returns
            ' unvalidated.
            txtLocation.Text = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "DMM Tool")
            '
            ' Schaltfläche zum Durchsuchen
            btnLocation.Bounds = New Drawing.Rectangle(CInt(310 * Helper.MulX), lblLocation.Top, CInt(20 * Helper.MulX), CInt(21 * Helper.MulY))
            btnLocation.Text = "…"
            btnLocation.BackColor = Drawing.SystemColors.Control ' Muss sein ...
            btnLocation.UseVisualStyleBackColor = True

            ' Baum befüllen
            tvContent.BeginUpdate()

            Dim ProgramNode As System.Windows.Forms.TreeNode
            ' The program node never gets children, so CollectChecked treats it as a leaf and
            ' reports its Name "Software".
            ProgramNode = tvContent.Nodes.Add("DMM Tool")
            ProgramNode.Name = "Software"
            ProgramNode.Checked = True

            ' Treiber der Messgeräte
            '
            If Directory.Exists(Path.Combine(Root, "Driver")) Then
                ' If the Driver folder exists but has no subfolders, this node stays a leaf and
                ' CollectChecked would report "Driver" itself when it is checked.
                Dim DriverNode As System.Windows.Forms.TreeNode = tvContent.Nodes.Add(App.L("InstallChoose.Driver"))
                DriverNode.Name = "Driver"
                For Each el As String In Directory.GetDirectories(Path.Combine(Root, "Driver"))
                    ' Underscores become spaces only in the display text; Name keeps the real
                    ' folder name so GetNodePath yields a usable path. Example: folder
                    ' "USB_Serial" shows "USB Serial" and yields "Driver\USB_Serial".
                    Dim n As System.Windows.Forms.TreeNode = DriverNode.Nodes.Add(System.IO.Path.GetFileName(el).Replace("_"c, " "c))
                    n.Name = System.IO.Path.GetFileName(el)
                Next
            End If

            ' Anleitungen
            '
            If Directory.Exists(Path.Combine(Root, "Manual")) Then
                Dim ManualNode As System.Windows.Forms.TreeNode = tvContent.Nodes.Add(App.L("InstallChoose.Manual"))
                ManualNode.Name = "Manual"
                For Each el As String In Directory.GetFiles(Path.Combine(Root, "Manual"))
                    ' The extension test is case-insensitive, so "Guide.PDF" is accepted, while
                    ' files without a .pdf extension are skipped.
                    If Not Path.GetExtension(el).ToLowerInvariant = ".pdf" Then Continue For

                    Dim n As System.Windows.Forms.TreeNode = ManualNode.Nodes.Add(System.IO.Path.GetFileNameWithoutExtension(el).Replace("_"c, " "c))
                    ' Name keeps the extension, so "Guide_EN.pdf" is shown as "Guide EN" but
                    ' collected as "Manual\Guide_EN.pdf".
                    n.Name = System.IO.Path.GetFileName(el)
                Next
            End If

            tvContent.EndUpdate()

            SetText()
        End Sub

        ''' <summary>
        ''' Text entsprechend der Spracheinstellungen setzen
        ''' </summary>
        Private Sub SetText()
            MyBase.Text = App.L("InstallChoose.Title")
            Help = App.L("InstallChoose.Message")

            CancelText = App.L("Generic.Back")
            OkText = App.L("Generic.Next")

            lblLocation.Text = App.L("InstallChoose.Location")

            ApplyLayout()
        End Sub

        ''' <summary>
        ''' Rekursion verhindern, damit sich die Rückmelder beim Setzen nicht gegenseitig auslösen
        ''' </summary>
        Private InsideAfterCheck As Boolean

        ''' <summary>
        ''' Gleicht übergeordnete und untergeordnete Knoten ab
        ''' </summary>
        ''' <param name="sender">Steuerelement</param>
        ''' <param name="e">Argumente</param>
        Private Sub tvContent_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvContent.AfterCheck
            ' Setting Checked inside this handler raises AfterCheck again; the flag makes those
            ' nested calls return at once, so only the user's original change drives the sync.
            If InsideAfterCheck Then Return
            InsideAfterCheck = True

            ' A top-level node pushes its own state down to all its children.
            If e.Node.Parent Is Nothing Then
                ' Haupt-Checkbox: An- bzw. Abwählen aller untergeordneten Knoten
                For Each n As System.Windows.Forms.TreeNode In e.Node.Nodes
                    If n.Checked <> e.Node.Checked Then n.Checked = e.Node.Checked
                Next
            Else
                ' Untergeordneter Knoten geändert, prüfen ob einer gesetzt ist
                Dim AnyChecked As Boolean = False
                ' A child change sets the parent to checked exactly when at least one sibling is
                ' checked. Example: unchecking the last checked manual also unchecks the Manual
                ' node.
                For Each Node As System.Windows.Forms.TreeNode In e.Node.Parent.Nodes
                    If Node.Checked Then AnyChecked = True
                Next
                If e.Node.Parent.Checked <> AnyChecked Then e.Node.Parent.Checked = AnyChecked
            End If
            InsideAfterCheck = False
        End Sub

        ''' <summary>
        ''' Schützt den ersten Knoten vor dem Abwählen
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Private Sub tvContent_BeforeCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvContent.BeforeCheck
            ' Nur der erste Knoten (Software)
            If tvContent.Nodes.IndexOf(e.Node) = 0 Then
                ' Verhindern, dass der Knoten abgewählt wird
                e.Cancel = e.Node.Checked
            End If
        End Sub

        ''' <summary>
        ''' Dialog zur Auswahl des Installationsverzeichnisses anzeigen.
        ''' </summary>
        Private Sub btnLocation_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLocation.Click
            Using dlg As New Windows.Forms.FolderBrowserDialog()
                dlg.Description = String.Format(App.L("InstallChoose.ChooseDir"), "DMM Tool")
                ' The browser opens at the current text box path; the path changes only when the
                ' user confirms with OK.
                dlg.SelectedPath = txtLocation.Text
                dlg.ShowNewFolderButton = True
                If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    txtLocation.Text = dlg.SelectedPath
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Prüft, ob das Installationsverzeichnis bereits existiert, und leert es nach Rückfrage.
        ''' </summary>
        Private Sub InstallChooseDialog_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
            ' Only an OK close is checked; closing with Back leaves the existing directory
            ' untouched.
            If DialogResult = Windows.Forms.DialogResult.OK Then
                If Directory.Exists(InstallLocation) Then
                    If MsgBox(App.L("InstallChoose.DirExists"), MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Try
                            ' This deletes the directory itself, not just its contents, so the
                            ' installer must create it again. A failure keeps the dialog open
                            ' below.
                            DeleteFilesAndFoldersRecursively(InstallLocation)
                        Catch ex As Exception
                            MsgBox(ex.Message & vbCrLf & vbCrLf & "Technical details:" & vbCrLf & ex.ToString, MsgBoxStyle.Critical)
                            e.Cancel = True
                        End Try
                    Else
                        ' Answering No cancels the close so the user can choose another directory.
                        e.Cancel = True
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Recurses through the tree and collects only leaves. A parent's own check state is never
        ''' reported; it contributes only through its checked children.
        ''' </summary>
        Private Function CollectChecked(ByVal Root As TreeNodeCollection) As String()
            Dim res As New List(Of String)
            For Each node As TreeNode In Root
                If node.Nodes.Count = 0 Then
                    If node.Checked Then res.Add(GetNodePath(node))
                Else
                    res.AddRange(CollectChecked(node.Nodes))
                End If
            Next
            Return res.ToArray()
        End Function

        ''' <summary>
        ''' Builds the path from the root down by recursing to the parent first. Example: Driver,
        ''' then USB_Serial gives "\Driver\USB_Serial"; TrimStart removes the leading separator to
        ''' give "Driver\USB_Serial".
        ''' </summary>
        Private Function GetNodePath(ByVal Node As TreeNode) As String
            Dim NodePath As String = ""
            If Node.Parent IsNot Nothing Then NodePath = GetNodePath(Node.Parent)
            NodePath &= "\" & Node.Name
            Return NodePath.TrimStart("\"c)
        End Function

        ''' <summary>
        ''' Files are deleted first and subfolders depth-first, because the non-recursive
        ''' Directory.Delete at the end only succeeds on an empty folder; any I/O error propagates
        ''' to the FormClosing handler.
        ''' </summary>
        Private Shared Sub DeleteFilesAndFoldersRecursively(ByVal Dir As String)
            For Each fileName As String In Directory.GetFiles(Dir)
                File.Delete(fileName)
            Next
            For Each folder As String In Directory.GetDirectories(Dir)
                DeleteFilesAndFoldersRecursively(folder)
            Next
            Threading.Thread.Sleep(1)
            Directory.Delete(Dir)
        End Sub

        ''' <summary>
        ''' Forcing the first node checked guarantees that "Software" is always in the result.
        ''' </summary>
        Friend ReadOnly Property SelectedItems() As String()
            Get
                ' Hauptknoten sicherheitshalber immer setzen
                tvContent.Nodes(0).Checked = True
                Return CollectChecked(tvContent.Nodes)
            End Get
        End Property

        Friend ReadOnly Property InstallLocation() As String
            Get
                Return txtLocation.Text
            End Get
        End Property
    End Class
End Namespace
