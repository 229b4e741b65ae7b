''' <summary>
''' Tests the install choice page through its controls. The first test builds Driver and Manual
''' folders beside the setup and checks the tree, the default location and the selected items the
''' page reports. The second test types an existing non-empty folder as the location and checks what
''' each answer to the overwrite question does. Files are created in SetupDir or a temp folder and
''' removed in Finally, because the page reads the file system when it is built.
''' </summary>
Public Class ChooseTests
    Inherits SetupTestBase

    <Fact>
    Public Sub OffersProgramDriversAndManualsBesideTheSetup()
        ' The folder name Meter_USB must appear as "Meter USB" in the tree, with the underscore
        ' shown as a space.
        Dim Driver As String = Path.Combine(SetupDir, "Driver", "Meter_USB")
        Dim Manual As String = Path.Combine(SetupDir, "Manual")
        Directory.CreateDirectory(Driver)
        Directory.CreateDirectory(Manual)
        File.WriteAllText(Path.Combine(Manual, "Quick_Guide.pdf"), "pdf")
        ' The text file shows that only the PDF is offered, because the Manuals node must hold
        ' exactly one child.
        File.WriteAllText(Path.Combine(Manual, "notes.txt"), "txt")
        Try
            Using Dialog As New InstallChooseDialog
                ' The tree is read right after construction, without showing the dialog, so its
                ' nodes must already be filled in New.
                Dim Tree As TreeView = Find(Of TreeView)(Dialog).Single
                Assert.Equal({"DMM Tool", "Drivers", "Manuals"}, Tree.Nodes.Cast(Of TreeNode).Select(Function(N) N.Text).ToArray)
                Assert.Equal("Meter USB", Tree.Nodes(1).Nodes.Cast(Of TreeNode).Single.Text)
                Assert.Equal("Quick Guide", Tree.Nodes(2).Nodes.Cast(Of TreeNode).Single.Text)
                ' With no location typed, the default is the DMM Tool folder under Program Files.
                Assert.Equal(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "DMM Tool"), Dialog.InstallLocation)

                ' The program cannot be unchecked; checking a category checks its entries.
                Tree.Nodes(0).Checked = False
                ' Unchecking node 0 must have no effect, and checking Manuals checks Quick Guide.
                ' SelectedItems therefore holds Software plus the manual's path relative to the
                ' setup folder, with the underscore kept.
                Tree.Nodes(2).Checked = True
                Assert.Equal({"Software", "Manual\Quick_Guide.pdf"}, Dialog.SelectedItems)
            End Using
        Finally
            ' Only the folders this test created are removed; SetupDir itself stays.
            Directory.Delete(Path.Combine(SetupDir, "Driver"), True)
            Directory.Delete(Manual, True)
        End Try
    End Sub

    ''' <summary>Types an existing folder as location, clicks Next and answers the question.</summary>
    Private Shared Function ChooseExisting(Answer As String, Target As String) As DialogResult
        ' A file and a subfolder make the target non-empty. The file is also what the No case
        ' checks for afterwards.
        File.WriteAllText(Path.Combine(Target, "old.txt"), "old")
        Directory.CreateDirectory(Path.Combine(Target, "sub"))
        Using Dialog As New InstallChooseDialog
            ' Answer is passed to ShowDialog together with the clicks. The result returned is the
            ' one the page closed with.
            Return ShowDialog(Dialog, Sub()
                                          Find(Of TextBox)(Dialog).Single.Text = Target
                                          FindButton(Dialog, "Next >").PerformClick()
                                      End Sub, Answer)
        End Using
    End Function

    <Fact>
    Public Sub AnExistingFolderIsRemovedOnlyAfterYes()
        Dim Target As String = TempFolder()
        Try
            ' No keeps the folder and does not go on (.NET keeps the page open; Mono's modal loop
            ' closes it as cancelled, which leads back to the welcome page).
            Assert.NotEqual(DialogResult.OK, ChooseExisting("No", Target))
            Assert.True(File.Exists(Path.Combine(Target, "old.txt")))

            ' Yes on the same folder must close the page with OK and remove the whole target,
            ' including the file and the subfolder. The Finally block only cleans up if that did
            ' not happen.
            Assert.Equal(DialogResult.OK, ChooseExisting("Yes", Target))
            Assert.False(Directory.Exists(Target))
        Finally
            If Directory.Exists(Target) Then Directory.Delete(Target, True)
        End Try
    End Sub
End Class
