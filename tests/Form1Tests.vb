''' <summary>
''' Drives Form1 as its user does: File > Open, the check boxes and RIP!, with each modal
''' dialog answered by a timer. Every test works in a temp folder of its own.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ' Two by two gives lx*hx/16*11 = 2.75, kept as 3, and 9 grid points.
    Const Savior As Integer = 50
    Const Points As Integer = 9
    Shared ReadOnly Tng As Byte() = {1, 2, 3, 0, 255}
    Shared ReadOnly Lev As Byte() = MakeLev()

    ''' <summary>
    ''' Each test instance gets its own random folder under the system temp path, and Dispose
    ''' deletes it with everything written inside.
    ''' </summary>
    ReadOnly tmp As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ReadOnly startFolder As String = Directory.GetCurrentDirectory()
    ReadOnly out As String = Path.Combine(tmp, "a", "b", "out")
    ''' <summary>
    ''' The form is built per test, so check box states set by one test never carry into another.
    ''' </summary>
    ReadOnly main As New Form1()

    Public Sub New()
        Directory.CreateDirectory(out)
        ' Showing the form puts it into Application.OpenForms, which lets the timer in Answering
        ' tell it apart from the dialogs it opens.
        main.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        main.Close()
        ' Restoring the start folder undoes the change made by the cancelled-dialog test, so later
        ' tests start from the same current directory and tmp is not current when it is deleted.
        Directory.SetCurrentDirectory(startFolder)
        Directory.Delete(tmp, True)
    End Sub

    Private Shared Function MakeLev() As Byte()
        ' The upper bound 50 + 4 + 9 * 21 + 6 = 249 gives 250 bytes: a 54-byte head, nine 21-byte
        ' point records ending at 243, and six trailing bytes.
        Dim data(Savior + 4 + Points * 21 + 6) As Byte
        For i As Integer = 0 To data.Length - 1
            ' The (i * 7 + 3) pattern puts a 1 at none of the bytes the patch sets, so the patched
            ' test can see every change.
            data(i) = CByte((i * 7 + 3) Mod 256)
        Next
        ' The value written here is 50 + 3 + 189 = 242.
        BitConverter.GetBytes(Savior + 3 + Points * 21).CopyTo(data, 13) ' jump
        BitConverter.GetBytes(2).CopyTo(data, 38) ' lx
        BitConverter.GetBytes(2).CopyTo(data, 42) ' hx
        Return data
    End Function

    ''' <summary>Writes a .wad in the layout Form1 reads and returns its path.</summary>
    Private Function MakeWad() As String
        ' The entries are a selected .tng and .lev, a file of another kind, and a name whose ".."
        ' parts climb out of Data.
        Dim entries As New Dictionary(Of String, Byte()) From {
            {"Data\Levels\X\a.tng", Tng}, {"Data\Levels\X\a.lev", Lev},
            {"Data\b.txt", Tng}, {"Data\..\..\escape.tng", Tng}}
        Dim wad As String = Path.Combine(tmp, "test.wad")
        Using w As New BinaryWriter(File.Create(wad))
            ' The 32-byte zero header is filled in at the end, once the count and directory
            ' position are known.
            w.Write(New Byte(&H1F) {})
            Dim offsets As New List(Of Integer)
            For Each data As Byte() In entries.Values
                offsets.Add(CInt(w.BaseStream.Position))
                w.Write(data)
            Next
            ' A Dictionary enumerates Values and its pairs in the same order, so offsets(i) in the
            ' next loop belongs to the entry being described; the directory position is stored
            ' less &H18.
            Dim directoryoffset As Integer = CInt(w.BaseStream.Position) - &H18
            Dim i As Integer = 0
            For Each entry In entries
                Dim name As Byte() = Text.Encoding.ASCII.GetBytes(entry.Key)
                For Each value As Integer In {entry.Value.Length, offsets(i), 0, name.Length}
                    w.Write(value)
                Next
                w.Write(name)
                w.Write(New Byte(11) {})
                w.Write(3) ' V, then V bytes and 12 more
                w.Write(New Byte(14) {})
                i += 1
            Next
            ' The header gets the entry count at &H14, a zero at &H18 and the directory position
            ' at &H1C.
            w.Seek(&H14, SeekOrigin.Begin)
            w.Write(entries.Count)
            w.Write(0)
            w.Write(directoryoffset)
        End Using
        Return wad
    End Function

    ''' <summary>
    ''' Runs click while a timer answers each dialog it opens, in order: a path is typed and
    ''' accepted, "" accepts, Nothing cancels. Returns the dialogs seen.
    ''' </summary>
    Private Function Answering(ByVal click As Action, ByVal ParamArray answers As String()) As List(Of Form)
        Dim seen As New List(Of Form)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                ' The last open form is taken as the newest dialog; the main form and dialogs
                ' already answered are skipped, so each dialog gets exactly one answer.
                Dim dialog As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                If dialog Is main OrElse seen.Contains(dialog) Then Return
                ' Dialogs beyond the supplied answers are cancelled, as if Nothing had been given.
                Dim answer As String = If(seen.Count < answers.Length, answers(seen.Count), Nothing)
                seen.Add(dialog)
                If answer Is Nothing Then
                    dialog.CancelButton.PerformClick()
                Else
                    If answer <> "" Then dialog.ActiveControl.Text = answer
                    dialog.AcceptButton.PerformClick()
                End If
            End Sub
        timer.Start()
        Try
            click()
        Finally
            ' The timer is disposed even if the click throws, so it cannot answer dialogs that
            ' open later.
            timer.Dispose()
        End Try
        Return seen
    End Function

    Private Sub Open()
        Dim wad As String = MakeWad()
        ' File > Open must raise exactly one dialog, which receives the archive path.
        Assert.Single(Answering(Sub() main.Menu.MenuItems(0).MenuItems(0).PerformClick(), wad))
    End Sub

    Private Function Rip(ByVal ParamArray answers As String()) As List(Of Form)
        Return Answering(Sub() CType(main.Controls.Find("btnPatch", True)(0), Button).PerformClick(), answers)
    End Function

    Private Function Check(ByVal name As String) As CheckBox
        Return CType(main.Controls.Find(name, True)(0), CheckBox)
    End Function

    Private Function Written(ByVal name As String) As String()
        Return Directory.GetFiles(tmp, name, SearchOption.AllDirectories)
    End Function

    <Fact>
    Public Sub StartShowsTheRipButton()
        Assert.Equal("RIP!", main.Controls.Find("btnPatch", True)(0).Text)
    End Sub

    <Fact>
    Public Sub TngIsWrittenUnderThePickedFolderLessItsFirstFolder()
        Open()
        ' The archive is open for reading elsewhere, so it can be read but not written.
        Using File.OpenRead(Path.Combine(tmp, "test.wad"))
            ' The typed path is out\dump, yet the file lands at out\Levels\X\a.tng, with the
            ' leading Data folder dropped.
            Assert.Single(Rip(Path.Combine(out, "dump")))
        End Using
        Assert.Equal(Tng, File.ReadAllBytes(Path.Combine(out, "Levels", "X", "a.tng")))
    End Sub

    <Fact>
    Public Sub UnpatchedLevIsWrittenAsItIs()
        Open()
        Check("chkLevU").Checked = True
        Check("chkTNG").Checked = False
        ' An earlier extracted file that this run does not select stays as it was, and a
        ' longer one that it rewrites keeps no old tail.
        Directory.CreateDirectory(Path.Combine(out, "Levels", "X"))
        File.WriteAllBytes(Path.Combine(out, "Levels", "X", "a.tng"), {9})
        ' The old 1000-byte a.lev must end up as the exact 250 bytes of Lev.
        File.WriteAllBytes(Path.Combine(out, "Levels", "X", "a.lev"), New Byte(999) {})
        Rip(Path.Combine(out, "dump"))
        Assert.Equal(Lev, File.ReadAllBytes(Path.Combine(out, "Levels", "X", "a.lev")))
        Assert.Equal({CByte(9)}, File.ReadAllBytes(Path.Combine(out, "Levels", "X", "a.tng")))
    End Sub

    <Fact>
    Public Sub PatchedLevMarksEveryGridPointPassable()
        Open()
        ' With the check boxes left at their start state, the .lev is written patched.
        Rip(Path.Combine(out, "dump"))
        Dim expected As Byte() = CType(Lev.Clone(), Byte())
        For point As Integer = 0 To Points - 1
            ' In each 21-byte point record after the 54-byte head, bytes 11 and 12 become 1; point
            ' 0 gives offsets 65 and 66, and point 8 gives 233 and 234.
            expected(Savior + 4 + point * 21 + 11) = 1
            expected(Savior + 4 + point * 21 + 12) = 1
        Next
        Assert.Equal(expected, File.ReadAllBytes(Path.Combine(out, "Levels", "X", "a.lev")))
    End Sub

    <Fact>
    Public Sub EntriesOfOtherKindsOrOutsideThePickedFolderAreNotWritten()
        Open()
        Rip(Path.Combine(out, "dump"))
        ' The search covers all of tmp, so a file written above out would still be found.
        Assert.Single(Written("a.tng"))
        Assert.Empty(Written("b.txt"))
        Assert.Empty(Written("escape.tng"))
    End Sub

    <Fact>
    Public Sub RipWithNoArchiveOnlySaysSo()
        Dim dialogs As List(Of Form) = Rip(Path.Combine(out, "dump"), "")
        ' The first dialog takes the folder path and the second is accepted as it stands, while
        ' out stays empty.
        Assert.Equal(2, dialogs.Count)
        Assert.Empty(Directory.GetFileSystemEntries(out))
    End Sub

    <Fact>
    Public Sub CancelledFolderDialogExtractsUnderTheCurrentFolder()
        Open()
        Directory.SetCurrentDirectory(out)
        ' Nothing cancels the folder dialog, and the second dialog is accepted.
        Assert.Equal(2, Rip(Nothing, "").Count)
        Assert.Equal(Tng, File.ReadAllBytes(Path.Combine(out, "Levels", "X", "a.tng")))
    End Sub

    <Fact>
    Public Sub LevOptionsUntickEachOther()
        ' Ticking one .lev option clears the other, in either order.
        Check("chkLevU").Checked = True
        Assert.False(Check("chkLevP").Checked)
        Check("chkLevP").Checked = True
        Assert.False(Check("chkLevU").Checked)
    End Sub
End Class
