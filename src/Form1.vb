''' <summary>
''' Loads a .gba or .bin image whole into loadedrom and scans it on a thread-pool task for up to
''' eight 128 KiB save regions. It copies each region into its own buffer, then lets the user write
''' those buffers out as .sav files or write one chosen .sav back over every region found. open_file
''' drives a scan: it resets the shared state and runs task1, which walks the form field byterotator
''' and calls operations to test each position, then runs task2, which copies the offsets operations
''' left in savedata into save0 to save7 and passes each through ifhalf. ExtractB_Click and
''' InjectB_Click act only once saveslotsdetected is above zero, and they read the offsets, buffers
''' and halfpatched flags the scan left behind. All state lives in public form fields shared by the
''' worker code and the UI handlers, and Label1.Text doubles as the stop signal from operations to
''' task1.
''' </summary>
Public Class Form1

    Public versiontext As String = "ver-2.0.2"

    Public file_name_in As String = ""
    Public infoReader_in As System.IO.FileInfo
    Public savevalue1 As Integer = 0
    Public savevalue2 As Integer = 0
    Public savevalue3 As Integer = 0
    Public savevalue4 As Integer = 0
    Public savevalue5 As Integer = 0
    Public savevalue6 As Integer = 0
    Public savevalue7 As Integer = 0
    Public savevalue8 As Integer = 0
    Public savevalue9 As Integer = 0
    Public savepartition1 As Integer = 0
    Public savepartition2 As Integer = 0
    Public savepartition3 As Integer = 0
    Public savepartition4 As Integer = 0
    Public savepartition5 As Integer = 0
    Public savepartition6 As Integer = 0
    Public savepartition7 As Integer = 0
    Public savepartition8 As Integer = 0
    Public savepartition9 As Integer = 0
    ''' <summary>
    ''' Start offset of each slot task2 has copied, indexed like savedata; InjectB_Click writes the
    ''' chosen save back at these offsets.
    ''' </summary>
    Public saveoffsets(7) As Integer
    ''' <summary>
    ''' Set to 1 by ifhalf for a slot whose second 64 KiB was rebuilt from its first; ExtractB_Click
    ''' reads it for the file name and InjectB_Click to cut injection to 64 KiB.
    ''' </summary>
    Public halfpatched(7) As Integer
    ''' <summary>
    ''' Count of slots task2 has copied; while it is zero the extract and inject handlers only
    ''' disable themselves.
    ''' </summary>
    Public saveslotsdetected As Integer = 0

    ''' <summary>
    ''' Eight 131072-byte buffers, one per slot, filled by task2 from the image and written out
    ''' whole by ExtractB_Click.
    ''' </summary>
    Public save0(131071) As Byte
    Public save1(131071) As Byte
    Public save2(131071) As Byte
    Public save3(131071) As Byte
    Public save4(131071) As Byte
    Public save5(131071) As Byte
    Public save6(131071) As Byte
    Public save7(131071) As Byte
    Public loadedsave(131071) As Byte
    ''' <summary>
    ''' The whole image as read by open_file; the scan reads it, and InjectB_Click edits it in place
    ''' before writing it back.
    ''' </summary>
    Public loadedrom As Byte()
    Public halfsuffix As String = ""

    ''' <summary>
    ''' Image length in bytes; the scan checks against it that a 128 KiB save fits inside the image.
    ''' </summary>
    Public datasize As Integer = 0
    ''' <summary>
    ''' Index of the next free savedata entry while scanning; operations records nothing once it
    ''' reaches 8, and open_file sets it back to 0 when a scan ends.
    ''' </summary>
    Public savecount As Integer = 0
    ''' <summary>
    ''' Number of matches operations recorded in the current scan; open_file enables extract and
    ''' inject only when it is nonzero.
    ''' </summary>
    Public savecounter As Integer = 0
    ''' <summary>
    ''' Start offset of each found save, -1 where none; the array is declared as strings, so the
    ''' integers stored here, the comparisons with -1 and the Hex calls all rely on implicit
    ''' conversion. operations fills entries in order from index 0, and task2 stops at the first -1.
    ''' </summary>
    Public savedata As String() = {-1, -1, -1, -1, -1, -1, -1, -1}
    ''' <summary>
    ''' Folder of the opened image; extracted .sav files are written there.
    ''' </summary>
    Public directory_path As String = ""

    ''' <summary>
    ''' Scan position in the image; task1 uses this field itself as its loop variable.
    ''' </summary>
    Public byterotator As Integer = 0


    Public thread As System.Threading.Thread
    Public scrolltext As Integer = 0


    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        versionlabel.Text = versiontext
        ' Without AllowDrop the form raises no DragEnter or DragDrop events.
        Me.AllowDrop = True
        Me.CenterToScreen()
        Label1.Text = "System Not Used"
        ' task1 and task2 read controls from thread-pool threads, and that relies on this check
        ' being off; their writes to controls go through Invoke.
        Control.CheckForIllegalCrossThreadCalls = False

    End Sub
    Private Sub Form1_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop

        Dim filePaths() As String =
    CType(e.Data.GetData(DataFormats.FileDrop), String())

        ' When several files are dropped, only the first path is used.
        file_name_in = filePaths(0)

        ' The match is a substring anywhere in the path, not the extension alone; a path that
        ' holds both is opened once.
        If file_name_in.Contains(".gba") Then
            open_file()
        ElseIf file_name_in.Contains(".bin") Then
            open_file()
        End If
        ' A path containing ".sav" gets a warning, and the buttons and counts are reset as after a
        ' cancelled open dialog.
        If file_name_in.Contains(".sav") Then

            Beep()
            MsgBox("Drag in an appropriate .gba or .bin!")

            ExtractB.Enabled = False
            InjectB.Enabled = False
            ProgressBar1.Value = 0
            savecounter = 0
            saveslotsdetected = 0

        End If

    End Sub


    Private Sub Form1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
            ' The Copy effect is what lets the drop happen; without it DragDrop is not raised.
            e.Effect = DragDropEffects.Copy
        End If
    End Sub
    Private Sub OpenButton_Click(sender As Object, e As EventArgs) Handles OpenButton.Click


        ' Clearing FileName keeps the previous path from showing as the default choice.
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Title = "Choose Target File"
        OpenFileDialog1.Filter = "GBA or BIN Files|*.gba;*.bin"

        With OpenFileDialog1
            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                Label1.Text = ""
                file_name_in = OpenFileDialog1.FileName

                open_file()

            Else
                ' The loaded image stays in memory, but with the slot count at zero both buttons
                ' stay inert until another file is opened.
                ExtractB.Enabled = False
                InjectB.Enabled = False
                ProgressBar1.Value = 0
                savecounter = 0
                saveslotsdetected = 0
                Exit Sub
            End If
        End With

    End Sub
    ''' <summary>
    ''' Tests the position in byterotator for a save and, on a match, records its start in savedata
    ''' and moves byterotator past it. With searchmode 0 it is called once per 4 KiB boundary and
    ''' keeps a sliding window of the 16-bit words at offset 4088 and partition words at 4094 of the
    ''' last three blocks, savevalue1 the oldest. With any other searchmode it is called for every
    ''' byte and reads those two words from each of the eight 4 KiB blocks starting at byterotator.
    ''' A read past the image end throws, and the catch returns with no match test for that
    ''' position.
    ''' </summary>
    Public Sub operations(ByVal searchmode As Integer)

        Dim readoffset As Integer = 0
        If searchmode = 0 Then
            ' byterotator - 8 is offset 4088 of the block that ends at this boundary; at 0x43000
            ' it reads 0x42FF8.
            readoffset = byterotator - 16 + 8
            Try
                ' task1 calls this only at multiples of 4096 from 4096 on, so the window fills
                ' over the first calls: at 4096 only the two newer words shift, and from 8192 on
                ' all three do.
                If byterotator < 4096 Then
                    savevalue3 = BitConverter.ToUInt16(loadedrom, readoffset)
                ElseIf byterotator < 8192 Then
                    savevalue2 = savevalue3
                    savevalue3 = BitConverter.ToUInt16(loadedrom, readoffset)
                Else
                    savevalue1 = savevalue2
                    savevalue2 = savevalue3
                    savevalue3 = BitConverter.ToUInt16(loadedrom, readoffset)
                End If
            Catch ex As Exception
                Exit Sub
            End Try

        Else
            Try
                ' Example: at byterotator 0x40000 the eight words come from 0x40FF8, 0x41FF8 and
                ' so on up to 0x47FF8, offset 4088 of each block in the 32 KiB that follows.
                readoffset = byterotator + 4088
                savevalue1 = BitConverter.ToUInt16(loadedrom, readoffset)
                readoffset = byterotator + 4088 + 4096
                savevalue2 = BitConverter.ToUInt16(loadedrom, readoffset)
                readoffset = byterotator + 4088 + 8192
                savevalue3 = BitConverter.ToUInt16(loadedrom, readoffset)
                readoffset = byterotator + 4088 + 12288
                savevalue4 = BitConverter.ToUInt16(loadedrom, readoffset)
                readoffset = byterotator + 4088 + 16384
                savevalue5 = BitConverter.ToUInt16(loadedrom, readoffset)
                readoffset = byterotator + 4088 + 20480
                savevalue6 = BitConverter.ToUInt16(loadedrom, readoffset)
                readoffset = byterotator + 4088 + 24576
                savevalue7 = BitConverter.ToUInt16(loadedrom, readoffset)
                readoffset = byterotator + 4088 + 28672
                savevalue8 = BitConverter.ToUInt16(loadedrom, readoffset)
            Catch ex As Exception
                Exit Sub
            End Try
        End If

        If byterotator = 0 Then
            'place a breakpoint here for debugging
        End If

        If searchmode = 0 Then
            ' byterotator - 2 is offset 4094 of the same block, the last two bytes before the
            ' boundary; at 0x43000 that is 0x42FFE.
            readoffset = byterotator - 16 + 14
            Try
                If byterotator < 4096 Then
                    savepartition3 = BitConverter.ToUInt16(loadedrom, readoffset)
                ElseIf byterotator < 8192 Then
                    savepartition2 = savepartition3
                    savepartition3 = BitConverter.ToUInt16(loadedrom, readoffset)
                Else
                    savepartition1 = savepartition2
                    savepartition2 = savepartition3
                    savepartition3 = BitConverter.ToUInt16(loadedrom, readoffset)
                End If
            Catch ex As Exception
                Exit Sub
            End Try

        Else
            Try
                ' For the same example the partition words come from 0x40FFE through 0x47FFE.
                readoffset = byterotator + 4094
                savepartition1 = BitConverter.ToUInt16(loadedrom, readoffset)
                readoffset = byterotator + 4094 + 4096
                savepartition2 = BitConverter.ToUInt16(loadedrom, readoffset)
                readoffset = byterotator + 4094 + 8192
                savepartition3 = BitConverter.ToUInt16(loadedrom, readoffset)
                readoffset = byterotator + 4094 + 12288
                savepartition4 = BitConverter.ToUInt16(loadedrom, readoffset)
                readoffset = byterotator + 4094 + 16384
                savepartition5 = BitConverter.ToUInt16(loadedrom, readoffset)
                readoffset = byterotator + 4094 + 20480
                savepartition6 = BitConverter.ToUInt16(loadedrom, readoffset)
                readoffset = byterotator + 4094 + 24576
                savepartition7 = BitConverter.ToUInt16(loadedrom, readoffset)
                readoffset = byterotator + 4094 + 28672
                savepartition8 = BitConverter.ToUInt16(loadedrom, readoffset)
            Catch ex As Exception
                Exit Sub
            End Try
        End If

        ' At most eight saves are recorded; once savecount reaches 8 the scan keeps walking but
        ' records nothing more.
        If savecount < 8 Then
            If searchmode = 0 Then
                ' A match needs the same word in every sampled block, that word neither 0 nor 255,
                ' every partition word 0, and the save's whole 128 KiB inside the image.
                If savevalue1 = savevalue2 AndAlso savevalue2 = savevalue3 AndAlso
                    savevalue1 <> 0 AndAlso savevalue1 <> 255 AndAlso _
                    savepartition1 = savepartition2 AndAlso savepartition2 = savepartition3 AndAlso savepartition1 = 0 AndAlso
                    byterotator - 12288 + 131072 <= datasize Then


                    savecounter += 1

                    ' The three matching words sit in the blocks starting 12288, 8192 and 4096
                    ' bytes back, so the save starts three 4 KiB blocks before this boundary.
                    ' Example: a match at 0x43000 records 0x40000, and the scan resumes at
                    ' 0x60000, with the block that starts there as its first read; the two older
                    ' words are cleared so the next match needs three blocks past the save.
                    savedata(savecount) = byterotator - 12288
                    ' A save that ends exactly at the image end is still recorded and counted, but
                    ' savecount is not advanced; the label text set here is what task1 checks to
                    ' end the scan.
                    If byterotator - 12288 + 131072 < datasize Then
                        byterotator = byterotator - 12288 + 131072
                        savevalue2 = 0
                        savevalue3 = 0
                    Else
                        Invoke(Sub() Label1.Text = "File size reached.")
                        Exit Sub
                    End If
                    savecount += 1

                End If

            Else
                ' Full search needs all eight words equal and neither 0 nor 255, all eight
                ' partition words 0, and the 128 KiB from byterotator inside the image.
                If savevalue1 = savevalue2 AndAlso savevalue2 = savevalue3 AndAlso savevalue3 = savevalue4 AndAlso _
                savevalue4 = savevalue5 AndAlso savevalue5 = savevalue6 AndAlso savevalue6 = savevalue7 AndAlso _
                savevalue7 = savevalue8 AndAlso savevalue1 <> 0 AndAlso savevalue1 <> 255 AndAlso _
                savepartition1 = savepartition2 AndAlso savepartition2 = savepartition3 AndAlso _
                savepartition3 = savepartition4 AndAlso savepartition4 = savepartition5 AndAlso _
                savepartition5 = savepartition6 AndAlso savepartition6 = savepartition7 AndAlso _
                savepartition7 = savepartition8 AndAlso savepartition1 = 0 AndAlso
                byterotator + 131072 <= datasize Then


                    savedata(savecount) = byterotator
                    savecounter += 1

                    ' The scan resumes past the save unless the save ends at the end of the image.
                    If byterotator + 131072 < datasize Then
                        ' The -1 offsets the For loop's own step, so the next position tested is
                        ' exactly byterotator + 131072; for a save at 0x40000 the scan continues
                        ' at 0x60000.
                        byterotator = byterotator + 131072 - 1
                    Else
                        ' As in quick mode, this label text is the stop signal task1 reads.
                        Invoke(Sub() Label1.Text = "File size reached.")
                        Exit Sub
                    End If
                    savecount += 1

                End If

            End If


        End If


    End Sub

    ''' <summary>
    ''' slot is the index whose halfpatched flag is set.
    ''' </summary>
    Public Function ifhalf(ByVal save As Byte(), ByVal slot As Integer)

        ' ToInt64 returns -1 only when all eight bytes are 0xFF, so the test needs bytes 0x10000
        ' to 0x10007 and 0x10010 to 0x10017 all 0xFF. When they are, the first 64 KiB is copied
        ' over the second in the array passed in, and that same array is returned.
        If BitConverter.ToInt64(save, 65536) = -1 AndAlso BitConverter.ToInt64(save, 65552) = -1 Then
            'this is a half patched save file
            For offset As Integer = 0 To 65535
                save(offset + 65536) = save(offset)
            Next
            halfsuffix = "-halfpatched"
            halfpatched(slot) = 1
        Else
            'this is a full size save file
        End If

        ifhalf = save
    End Function
    Private Sub ExtractB_Click(sender As Object, e As EventArgs) Handles ExtractB.Click

        ' With no slot copied, both buttons are disabled and nothing is written.
        If saveslotsdetected = 0 Then
            ExtractB.Enabled = False
            InjectB.Enabled = False
            Exit Sub
        End If

        ' One timestamp serves the whole run, so every file of one extraction shares it; the
        ' hyphens keep the time valid in a Windows file name.
        Dim timestamp As String = Now.ToString("yyyy-MM-dd HH-mm-ss")

        For slot As Integer = 0 To 7
            ' Slots 0 to saveslotsdetected - 1 match the run of savedata entries task2 copied.
            If slot < saveslotsdetected Then

                ' halfsuffix is set per slot here, so the field shared with task2 and ifhalf does
                ' not carry one slot's suffix onto another.
                If halfpatched(slot) = 1 Then
                    halfsuffix = "-halfpatched"
                Else
                    halfsuffix = ""
                End If

                Select Case slot
                    Case 0
                        ' Example: slot 0 at 0x40000, half-patched, becomes
                        ' save0-<timestamp>-0x40000-halfpatched.sav; the buffer is written whole
                        ' at 131072 bytes either way.
                        System.IO.File.WriteAllBytes(directory_path & "\save0-" & timestamp & "-0x" & Hex(savedata(slot)) & halfsuffix & ".sav", save0)
                    Case 1
                        System.IO.File.WriteAllBytes(directory_path & "\save1-" & timestamp & "-0x" & Hex(savedata(slot)) & halfsuffix & ".sav", save1)
                    Case 2
                        System.IO.File.WriteAllBytes(directory_path & "\save2-" & timestamp & "-0x" & Hex(savedata(slot)) & halfsuffix & ".sav", save2)
                    Case 3
                        System.IO.File.WriteAllBytes(directory_path & "\save3-" & timestamp & "-0x" & Hex(savedata(slot)) & halfsuffix & ".sav", save3)
                    Case 4
                        System.IO.File.WriteAllBytes(directory_path & "\save4-" & timestamp & "-0x" & Hex(savedata(slot)) & halfsuffix & ".sav", save4)
                    Case 5
                        System.IO.File.WriteAllBytes(directory_path & "\save5-" & timestamp & "-0x" & Hex(savedata(slot)) & halfsuffix & ".sav", save5)
                    Case 6
                        System.IO.File.WriteAllBytes(directory_path & "\save6-" & timestamp & "-0x" & Hex(savedata(slot)) & halfsuffix & ".sav", save6)
                    Case 7
                        System.IO.File.WriteAllBytes(directory_path & "\save7-" & timestamp & "-0x" & Hex(savedata(slot)) & halfsuffix & ".sav", save7)
                End Select

            End If


        Next

        Beep()
        ProgressBar1.Value = ProgressBar1.Maximum()
        Label1.Text = "Extraction done!" & vbNewLine & "Pending further use."


    End Sub

    Private Sub InjectB_Click(sender As Object, e As EventArgs) Handles InjectB.Click

        If saveslotsdetected = 0 Then
            ExtractB.Enabled = False
            InjectB.Enabled = False
            Exit Sub
        End If

        ' The image in memory is written beside the original with a .bak extension, replacing any
        ' earlier one, before the dialog opens, so a cancel still leaves it. loadedrom keeps
        ' injected bytes, so a second injection on the same load backs up the first one's result.
        IO.File.WriteAllBytes(IO.Path.ChangeExtension(file_name_in, "bak"), loadedrom)

        Dim save_name_in As String = ""

        OpenFileDialog2.FileName = ""
        OpenFileDialog2.Title = "Choose Save File To Import"
        OpenFileDialog2.Filter = "SAV Files|*.sav;*.SAV"

        With OpenFileDialog2
            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                save_name_in = OpenFileDialog2.FileName
            Else
                Exit Sub
            End If
        End With

        ' The chosen file is read whole; its length limits how much is copied below.
        loadedsave = IO.File.ReadAllBytes(save_name_in)

        Dim lastbyte As Integer = 0
        Dim halfpatchedcount As Integer = 0
        For slot As Integer = 0 To 7
            If halfpatched(slot) > 0 Then
                halfpatchedcount += 1
            End If
        Next
        ' If any slot was half-patched, only the first 64 KiB (bytes 0 to 65535) of the chosen
        ' save goes into each slot; otherwise all 128 KiB. A shorter save file fills only its own
        ' length.
        If halfpatchedcount > 0 Then
            lastbyte = 65535
        Else
            lastbyte = 131071
        End If

        ' The same save goes into every detected slot at its offset in saveoffsets; an empty save
        ' file makes the inner range 0 to -1, so nothing is copied and the image is rewritten
        ' unchanged.
        For slot As Integer = 0 To saveslotsdetected - 1
            ' Bytes past lastbyte are ignored, so a 256 KiB file with no half-patched slot still
            ' writes only 131072 bytes per slot.
            For save_offset As Integer = 0 To Math.Min(lastbyte, loadedsave.Length - 1)
                loadedrom(saveoffsets(slot) + save_offset) = loadedsave(save_offset)
            Next
        Next

        ' The original is deleted and rewritten with the edited image; the .bak written above
        ' holds the bytes from before this injection.
        My.Computer.FileSystem.DeleteFile(file_name_in)
        IO.File.WriteAllBytes(file_name_in, loadedrom)

        Beep()
        ProgressBar1.Value = ProgressBar1.Maximum()
        Label1.Text = "Injection complete!" & vbNewLine & "Pending further use."

    End Sub

    ''' <summary>
    ''' Runs one scan of the file in file_name_in. As an Async Sub it returns to its caller at the
    ''' first Await, so the UI stays live while task1 and then task2 run on the thread pool. The
    ''' open, extract, inject and search-mode controls stay disabled until both finish. It then
    ''' reports the count and offsets, enables extract and inject only if a match was recorded, and
    ''' resets savecount for the next scan.
    ''' </summary>
    Private Async Sub open_file()

        ' Overwriting Label1 also clears any "File size reached." left from a previous scan, which
        ' task1 would otherwise read at once as a stop signal.
        Label1.Text = "Calculating.."
        OpenButton.Enabled = False
        ExtractB.Enabled = False
        InjectB.Enabled = False
        FullSearchRadio.Enabled = False
        QuickSearchRadio.Enabled = False
        ProgressBar1.Value = 0
        savecounter = 0
        saveslotsdetected = 0

        ' Every slot is marked empty, since task2 copies savedata entries until the first -1.
        For counter1 As Integer = 0 To 7
            savedata(counter1) = -1
            saveoffsets(counter1) = 0
            halfpatched(counter1) = 0
        Next
        ' The quick search's words slide on from the last scan, so the two older ones are cleared
        ' as after a found save.
        savevalue2 = 0
        savevalue3 = 0

        directory_path = System.IO.Path.GetDirectoryName(file_name_in)
        infoReader_in = My.Computer.FileSystem.GetFileInfo(file_name_in)

        datasize = infoReader_in.Length

        loadedrom = IO.File.ReadAllBytes(file_name_in)

        ' task2 appends each found offset with a trailing ", " to this text, which is trimmed when
        ' the scan ends.
        FoundLabel.Text = "save(s) found: "

        Dim tasks = New List(Of Task)
        tasks.Add(Task.Run(AddressOf task1))

        ' task2 must wait for task1, because it reads the offsets task1's scan leaves in savedata.
        Await Task.WhenAll(tasks)

        Dim tasks1 = New List(Of Task)
        tasks1.Add(Task.Run(AddressOf task2))

        Await Task.WhenAll(tasks1)

        QuickSearchRadio.Enabled = True
        OpenButton.Enabled = True
        FullSearchRadio.Enabled = True

        Beep()
        ProgressBar1.Value = ProgressBar1.Maximum()

        If savecounter <> 0 Then
            ' Example: with saves at 0x40000 and 0x60000 the label holds "save(s) found:
            ' 0x0040000, 0x0060000, "; cutting the last two characters and putting the count in
            ' front gives "2 save(s) found: 0x0040000, 0x0060000."
            FoundLabel.Text = saveslotsdetected & " " & FoundLabel.Text.Substring(0, Len(FoundLabel.Text) - 2) & "."
            Label1.Text = "Loading done!" & vbNewLine & "Pending further use."
            ExtractB.Enabled = True
            InjectB.Enabled = True

        Else
            FoundLabel.Text = "Save(s) found: None."
            Label1.Text = "No saves found!" & vbNewLine & "Pending further use."
            ExtractB.Enabled = False
            InjectB.Enabled = False
        End If
        ' savecount is reset only here, so the next scan starts recording at index 0.
        savecount = 0

    End Sub


    ''' <summary>
    ''' The scan loop, run on a thread-pool thread. With the full-search radio unchecked it calls
    ''' operations(0) at each 4 KiB boundary; otherwise it calls operations(1) at every byte. It
    ''' ends early when operations reports the end of the image through Label1.Text.
    ''' </summary>
    Async Function task1() As Task

        ' Progress steps are counted in bytes against this maximum.
        Invoke(Sub() ProgressBar1.Maximum = datasize - 1)

        ' byterotator is the form field that operations also moves, so jumping past a found save
        ' changes where this loop resumes; operations sets it to the save's end, and the next
        ' boundary sampled reads the block that starts there.
        For byterotator = 0 To datasize - 1


            If FullSearchRadio.Checked = False Then
                ' The > 16 test only excludes position 0, so the first sample is at 4096, with one
                ' whole block behind it.
                If byterotator > 16 AndAlso byterotator Mod 4096 = 0 Then
                    Try
                        Invoke(Sub() ProgressBar1.Value += 4096)
                    Catch ex As Exception
                    End Try

                    operations(0)
                    ' operations sets this text through Invoke when a save ends exactly at the
                    ' image end, and reading it back here is how the loop learns to stop.
                    If Label1.Text = "File size reached." Then
                        Exit Function
                    End If
                End If
            Else
                ' A step that would take Value past Maximum throws, and the empty Catch drops it
                ' so the scan goes on.
                Try
                    Invoke(Sub() ProgressBar1.Value += 1)
                Catch ex As Exception
                End Try
                operations(1)
                If Label1.Text = "File size reached." Then
                    Exit Function
                End If
            End If
        Next

        ' This is the only Await, and it comes last, so the whole loop runs synchronously on the
        ' pool thread Task.Run started.
        Await Task.Delay(1)

    End Function

    ''' <summary>
    ''' Copies each found save out of loadedrom into its slot buffer; after a slot's last byte it
    ''' checks the buffer with ifhalf, counts the slot, records its offset in saveoffsets and
    ''' appends it to FoundLabel. It walks savedata from index 0 and stops at the first -1, so no
    ''' entry after an empty one is copied.
    ''' </summary>
    Async Function task2() As Task

        Dim rom_offset As Integer = 0

        For savedata_search As Integer = 0 To 7

            If savedata(savedata_search) <> -1 Then
                For save_offset As Integer = 0 To 131071

                    ' operations records only a start whose 131072 bytes fit within datasize, so
                    ' this index stays inside loadedrom.
                    rom_offset = savedata(savedata_search) + save_offset

                    If savedata_search = 0 Then
                        save0(save_offset) = loadedrom(rom_offset)
                    ElseIf savedata_search = 1 Then
                        save1(save_offset) = loadedrom(rom_offset)
                    ElseIf savedata_search = 2 Then
                        save2(save_offset) = loadedrom(rom_offset)
                    ElseIf savedata_search = 3 Then
                        save3(save_offset) = loadedrom(rom_offset)
                    ElseIf savedata_search = 4 Then
                        save4(save_offset) = loadedrom(rom_offset)
                    ElseIf savedata_search = 5 Then
                        save5(save_offset) = loadedrom(rom_offset)
                    ElseIf savedata_search = 6 Then
                        save6(save_offset) = loadedrom(rom_offset)
                    ElseIf savedata_search = 7 Then
                        save7(save_offset) = loadedrom(rom_offset)
                    End If


                    If save_offset = 131071 Then
                        ' halfsuffix is cleared before each check, since ifhalf only ever sets it.
                        halfsuffix = ""
                        If savedata_search = 0 Then
                            save0 = ifhalf(save0, savedata_search)
                        ElseIf savedata_search = 1 Then
                            save1 = ifhalf(save1, savedata_search)
                        ElseIf savedata_search = 2 Then
                            save2 = ifhalf(save2, savedata_search)
                        ElseIf savedata_search = 3 Then
                            save3 = ifhalf(save3, savedata_search)
                        ElseIf savedata_search = 4 Then
                            save4 = ifhalf(save4, savedata_search)
                        ElseIf savedata_search = 5 Then
                            save5 = ifhalf(save5, savedata_search)
                        ElseIf savedata_search = 6 Then
                            save6 = ifhalf(save6, savedata_search)
                        ElseIf savedata_search = 7 Then
                            save7 = ifhalf(save7, savedata_search)
                        End If

                        saveslotsdetected += 1
                        saveoffsets(savedata_search) = savedata(savedata_search)
                        ' PadLeft gives seven hex digits, so 0x40000 shows as 0x0040000; Invoke
                        ' waits for the UI thread to run the lambda, so it reads savedata_search
                        ' before the loop moves on.
                        Invoke(Sub() FoundLabel.Text &= "0x" & Hex(saveoffsets(savedata_search)).PadLeft(7, "0"c) & ", ")
                    End If
                Next
            Else
                Exit Function
            End If
        Next

        ' As in task1, the only Await comes after all the work.
        Await Task.Delay(1)

    End Function

End Class
