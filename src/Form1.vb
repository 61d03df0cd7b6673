' Extracts the entries of a .wad archive into a chosen folder, and can also rewrite two bytes in
' every record of a lev entry's grid while copying it. The menu handler stores the archive path.
' btnPatch_Click reads the header and walks the directory table one entry at a time, seeking back
' and forth between the table and each entry's data. IsInsideFolder keeps each output path under
' the chosen folder. Three check boxes decide what is written: tng entries, lev entries copied
' unchanged, or lev entries with the patch; the two lev boxes clear each other.
Imports System.IO

Public Class Form1

    ''' <summary>
    ''' In patch mode these are read from offsets 38 and 42 of a lev entry and fix the grid size,
    ''' blocksize = (lx + 1) * (hx + 1).
    ''' </summary>
    Dim lx As Integer 'lx
    Dim hx As Integer 'hx

    Dim offset As Integer
    Dim offset2 As Integer
    Dim levfinaloffset As Integer
    Dim jump As Integer
    Dim blocksize As Integer
    Dim spareblocksize As Integer
    ''' <summary>
    ''' This byte replaces two bytes in each grid record of a patched lev entry. btnPatch_Click sets
    ''' it to 1 before each run.
    ''' </summary>
    Dim passable As Byte
    Dim savior As Integer
    Dim stringval As Integer
    Dim numberfiles As Integer
    Dim levnumberfiles As Integer
    Dim FreeRoam As Integer
    Dim endFreeroam As Integer
    Dim fileskip As Integer
    Dim filename As String

    Dim eleven As Integer
    Dim twentyone As Integer
    Dim twentyonesize As Integer
    Dim newoffset As Integer
    Dim valfilename As String
    Dim exportdirectory As String
    Dim savefilename As String
    Dim endoffile As Integer
    Dim pass As Integer
    Dim trick As Integer
    Dim skip As Byte

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Windows Forms dialogs need a single-threaded apartment, so the entry point is marked
    ''' STAThread.
    ''' </summary>
    <STAThread()> Public Shared Sub Main()
        Application.Run(New Form1)
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Only records the chosen path. If the dialog is cancelled before any file was picked,
    ''' filename stays empty, and btnPatch_Click checks for that.
    ''' </summary>
    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        OpenFD.Filter = "Wad File (.Wad) | *.Wad"
        OpenFD.InitialDirectory = ""
        OpenFD.Title = "Open Fable .Wad File"
        OpenFD.ShowDialog()
        filename = OpenFD.FileName
    End Sub

    ''' <summary>
    ''' Reads the header ints at 0x14, 0x18 and 0x1C, then reads each directory record and copies
    ''' the matching entry's data. Between steps it seeks back to the next record, because every
    ''' read uses the stream's current position.
    ''' </summary>
    Private Sub btnPatch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPatch.Click

        passable = &H1
        SaveFD.Filter = ""
        SaveFD.InitialDirectory = ""
        SaveFD.Title = "Pick Directory"
        SaveFD.FileName = "Fable Wad Dumper"
        ' The save dialog is used only to choose a folder. The preset name is dropped below.
        SaveFD.ShowDialog()

        savefilename = SaveFD.FileName
        ' Only the folder of the chosen path is kept, with its trailing separator ('\' or '/'),
        ' and the typed name is dropped. A path with no separator yields an empty string, so
        ' output goes under the current directory.
        Dim lastbackslash As Integer = savefilename.LastIndexOfAny("\/")
        lastbackslash = lastbackslash + 1
        savefilename = savefilename.Substring(0, lastbackslash)
        '***************************************************

        If filename = "" Then
            MsgBox("Try to select a file next time")
        Else
            Dim fs As New FileStream(filename, FileMode.Open, FileAccess.Read)
            If filename = "" Then
                MsgBox("Enter a File")
            Else
                ' An empty folder does not stop the run. Relative paths then resolve against the
                ' current directory.
                If savefilename = "" Then
                    MsgBox("Extracting Here Then")
                End If
                '--------------> Return Offset pointers from header
                Dim br As New BinaryReader(fs)
                br.BaseStream.Seek(&H14, SeekOrigin.Begin) 'Seek xx
                Dim numberfiles As Integer = br.ReadInt32()
                Dim trashbytes As Integer = br.ReadInt32()
                Dim directoryoffset As Integer = br.ReadInt32()
                ' The table begins 0x18 bytes past the offset stored in the header.
                Dim directorylisting As Integer = directoryoffset + &H18

                br.BaseStream.Seek(directorylisting, SeekOrigin.Begin) 'Seek xx
                ' VB arrays declared with bound n hold n + 1 items. Slot 0 is unused because
                ' entries are numbered from 1. A count of zero skips the loop.
                Dim filelength(numberfiles) As Integer
                Dim fileoffset(numberfiles) As Integer
                Dim valueof As String
                Dim filename(numberfiles) As String
                Dim wadfilename(numberfiles) As String
                Dim wadfileext(numberfiles) As String
                Dim filevaluelength(numberfiles) As Integer
                '************************************************************
                Dim i As Integer
                Dim pointer As Integer
                Dim stringval As Integer
                Dim fileskip As Integer
                Dim valueofname As Integer
                Dim valueofbyte As Byte
                Dim bytecount As Byte
                newoffset = directorylisting
                ' Each directory record holds four ints (length, data offset, an ignored int, name
                ' length), then the name, then more fields that are used only to find the next
                ' record.
                For i = 1 To numberfiles
                    pointer = 0
                    exportdirectory = ""
                    valfilename = ""
                    filelength(i) = br.ReadInt32()
                    fileoffset(i) = br.ReadInt32()
                    trashbytes = br.ReadInt32()
                    filevaluelength(i) = br.ReadInt32()

                    For stringval = 1 To filevaluelength(i)
                        If stringval = 0 Then
                            filename(i) = "D"
                        End If
                        ' ReadChar decodes with the reader's default UTF-8 encoding, so the name
                        ' length counts characters. For ASCII names, that equals bytes.
                        valueof = br.ReadChar()
                        filename(i) = filename(i) & valueof
                        ' Finds the first '\' in the name read so far; only the value after the
                        ' last character matters. For "Data\Levels\A.lev", valfilename becomes
                        ' "Levels\A.lev". With no '\', -1 + 1 gives 0 and the whole name is kept.
                        pointer = filename(i).IndexOfAny("\")
                        pointer = pointer + 1
                        valfilename = filename(i).Substring(pointer, Len(filename(i)) - pointer)
                    Next

                    ' This is the folder part with its trailing separator, or empty when the
                    ' name has no folder. Its '\' become this system's separator.
                    Dim lastfolderbackslash As Integer = valfilename.LastIndexOfAny("\")
                    lastfolderbackslash = lastfolderbackslash + 1
                    exportdirectory = valfilename.Substring(0, lastfolderbackslash).Replace("\"c, Path.DirectorySeparatorChar)
                    Dim lastbackslash2 As Integer = filename(i).LastIndexOfAny("\")
                    lastbackslash2 = lastbackslash2 + 1
                    ' Here the last '\' is used, so the example gives wadfilename "A.lev",
                    ' wadfileext "lev" and exportdirectory "Levels\". Output keeps every folder
                    ' below the first one.
                    wadfilename(i) = filename(i).Substring(lastbackslash2, Len(filename(i)) - lastbackslash2)
                    Dim lastperiod As Integer = wadfilename(i).LastIndexOfAny(".")
                    lastperiod = lastperiod + 1
                    wadfileext(i) = wadfilename(i).Substring(lastperiod, Len(wadfilename(i)) - lastperiod)
                    ' The next record's position comes from a length field stored 0x1C + name
                    ' length bytes into the current record, plus that field's value and 0x10. For
                    ' example, a record at 0x1000 with a 20-char name reads the field at 0x1030; a
                    ' value of 8 puts the next record at 0x1048.
                    newoffset = newoffset + &H1C + filevaluelength(i)
                    br.BaseStream.Seek(newoffset, SeekOrigin.Begin)
                    pass = 0
                    stringval = 0
                    fileskip = 0
                    valueofname = br.ReadInt32()
                    newoffset = newoffset + valueofname + &H10
                    ' Data is read from the entry's own offset, and the reader later seeks back to
                    ' newoffset.
                    br.BaseStream.Seek(fileoffset(i), SeekOrigin.Begin)
                    ' Entries whose path resolves outside the chosen folder (for example, through
                    ' "..\") are not written. The seek is needed because the next record is read
                    ' from the current position.
                    If Not IsInsideFolder(savefilename, savefilename & exportdirectory & wadfilename(i)) Then
                        br.BaseStream.Seek(newoffset, SeekOrigin.Begin)
                        Continue For
                    End If
                    ' An empty combined path means the current folder, so no directory is created.
                    If savefilename & exportdirectory = "" OrElse System.IO.Directory.Exists(savefilename & exportdirectory) Then
                        ' path exists already; an empty one is the current folder
                    Else
                        System.IO.Directory.CreateDirectory(savefilename & exportdirectory)
                    End If
                    Dim writerfilestream As System.IO.FileStream
                    Dim wbw As System.IO.BinaryWriter
                    'Save TNG Files
                    If chkTNG.Checked = True Then
                        If wadfileext(i) = "tng" Then
                            writerfilestream = New System.IO.FileStream(savefilename & exportdirectory & wadfilename(i), IO.FileMode.Create, IO.FileAccess.Write)
                            wbw = New BinaryWriter(writerfilestream)
                        End If
                    End If
                    'Save Unpatched Lev
                    If chkLevU.Checked = True Then
                        If wadfileext(i) = "lev" Then
                            writerfilestream = New System.IO.FileStream(savefilename & exportdirectory & wadfilename(i), IO.FileMode.Create, IO.FileAccess.Write)
                            wbw = New BinaryWriter(writerfilestream)
                        End If
                    End If
                    'Save Patched Lev
                    If chkLevP.Checked = True Then
                        If wadfileext(i) = "lev" Then
                            writerfilestream = New System.IO.FileStream(savefilename & exportdirectory & wadfilename(i), IO.FileMode.Create, IO.FileAccess.Write)
                            wbw = New BinaryWriter(writerfilestream)
                        End If
                    End If
                    If wadfileext(i) = "tng" Then
                        If chkTNG.Checked = True Then
                            For fileskip = 1 To filelength(i)
                                valueofbyte = br.ReadByte()
                                wbw.Write(valueofbyte)
                            Next
                        End If
                    End If
                    '-----------------LEV FILE-------------------
                    If wadfileext(i) = "lev" Then           'UnPatched AI Grid Lev File Save
                        If chkLevU.Checked = True Then
                            For fileskip = 1 To filelength(i)
                                valueofbyte = br.ReadByte()
                                wbw.Write(valueofbyte)
                            Next
                        End If
                        If chkLevP.Checked = True Then           'Add Patch
                            ' Patch mode copies the whole entry, reading each header int so that
                            ' the grid can be located.
                            For fileskip = 1 To 13
                                valueofbyte = br.ReadByte()
                                wbw.Write(valueofbyte)
                            Next
                            ' The header ints sit at offsets 13, 26, 38 and 42 of the lev
                            ' data, and each is kept and written through.
                            jump = br.ReadInt32()
                            wbw.Write(jump)
                            For bytecount = 1 To 9
                                valueofbyte = br.ReadByte()
                                wbw.Write(valueofbyte)
                            Next
                            trick = br.ReadInt32()
                            wbw.Write(trick)
                            For fileskip = 1 To 8
                                valueofbyte = br.ReadByte()
                                wbw.Write(valueofbyte)
                            Next
                            lx = br.ReadInt32()
                            wbw.Write(lx)
                            hx = br.ReadInt32()
                            wbw.Write(hx)

                            ' "/" is floating division, and storing the result in an Integer
                            ' rounds it. For lx = hx = 32, eleven = 1024 / 16 * 11 = 704.
                            eleven = (((lx * hx) / 16) * 11)
                            ' This equals (lx + 1) * (hx + 1). With 32 by 32 that gives 1089
                            ' records of 21 bytes each.
                            blocksize = lx * hx + (lx + hx + 1) '(Row * collumn)+(row+collumn+1)

                            ' The grid starts at savior + 4 and ends at jump + 4 - eleven. For
                            ' jump = 30000 with the numbers above, savior = 30000 - (704 + 22869)
                            ' = 6427.
                            savior = jump - (eleven + ((blocksize) * 21))
                            '*********************************************************************
                            For fileskip = 1 To savior - 42 '(passable block)
                                valueofbyte = br.ReadByte()
                                wbw.Write(valueofbyte)
                            Next

                            ' Every 21-byte record is copied except bytes 11 and 12. Those are
                            ' read and discarded, and passable is written in their place, so the
                            ' output length stays the same.
                            For fileskip = 1 To blocksize
                                For bytecount = 1 To 11
                                    valueofbyte = br.ReadByte()
                                    wbw.Write(valueofbyte)
                                Next
                                wbw.Write(passable)
                                wbw.Write(passable)
                                skip = br.ReadByte() '0
                                skip = br.ReadByte() '0
                                For bytecount = 1 To 4
                                    valueofbyte = br.ReadByte() '0
                                    wbw.Write(valueofbyte)
                                Next
                                valueofbyte = br.ReadByte() 'Flags Bit(50=Water;100=Swim) Float
                                wbw.Write(valueofbyte)
                                valueofbyte = br.ReadByte() 'Nuffing
                                wbw.Write(valueofbyte)
                                valueofbyte = br.ReadByte() 'Nuffing
                                wbw.Write(valueofbyte)
                                valueofbyte = br.ReadByte() 'Anim?
                                wbw.Write(valueofbyte)
                            Next
                            ' This is the rest of the entry after the grid, so the total written
                            ' equals filelength(i).
                            endoffile = filelength(i) - (savior + &H4 + ((blocksize) * 21))
                            For fileskip = 1 To endoffile
                                valueofbyte = br.ReadByte()
                                wbw.Write(valueofbyte)
                            Next
                        End If

                    End If

                    ' Closing the BinaryWriter also closes its file stream, which writes the
                    ' extracted file out.
                    If Not wbw Is Nothing Then
                        wbw.Close()
                    End If

                    br.BaseStream.Seek(newoffset, SeekOrigin.Begin)

                Next     'file length loop
                fs.Close()
                br.Close()

            End If
        End If

    End Sub


    ''' <summary>
    ''' Both paths are resolved against the current directory, so an empty or relative base folder
    ''' works. The trailing separator keeps a folder such as "out" from matching a sibling such as
    ''' "outer". The prefix test ignores case.
    ''' </summary>
    Private Function IsInsideFolder(ByVal baseFolder As String, ByVal target As String) As Boolean
        Dim root As String = Path.GetFullPath(Path.Combine(Directory.GetCurrentDirectory(), baseFolder))
        If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            root &= Path.DirectorySeparatorChar
        End If
        Dim full As String = Path.GetFullPath(Path.Combine(Directory.GetCurrentDirectory(), target))
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' End stops the whole application at once.
    ''' </summary>
    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem3.Click
        End
    End Sub

    Private Sub MenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Unchecking chkLevP raises its own handler, but that handler acts only when its box is
    ''' checked, so the two handlers do not call each other in a loop. Unchecking a box never checks
    ''' the other one.
    ''' </summary>
    Private Sub chkLevU_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkLevU.CheckedChanged
        If chkLevU.Checked = True Then
            chkLevP.Checked = False
        End If
    End Sub

    Private Sub chkLevP_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkLevP.CheckedChanged
        If chkLevP.Checked = True Then
            chkLevU.Checked = False
        End If
    End Sub
End Class
