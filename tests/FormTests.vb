Imports System.Threading
Imports bootleg_gba_sav

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Subclass that exposes the form's protected OnDragDrop, so tests can feed it a file drop without
''' a real drag gesture.
''' </summary>
Public Class DropForm
    Inherits Form1

    Public Sub Drop(file As String)
        ' The data object carries a FileDrop list holding just the one path; key state and drop
        ' coordinates are all 0.
        OnDragDrop(New DragEventArgs(New DataObject(DataFormats.FileDrop, New String() {file}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

End Class

Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' Suffix that the tests expect on the status label after each finished operation.
    ''' </summary>
    Private Const Done As String = vbNewLine & "Pending further use."
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own random temp folder and
    ''' its own form.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly form As DropForm
    Private shownMessage As String

    Public Sub New()
        Directory.CreateDirectory(folder)
        ' Installed before the form is created, so work the form posts back runs on this thread
        ' whenever AwaitSearch or a modal dialog pumps messages.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        form = New DropForm()
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        ' A recursive delete also removes the backups and extracted .sav files that the tests
        ' leave beside the images.
        Directory.Delete(folder, True)
    End Sub

    ' Filler bytes, with every 4 KiB block of each area inside the image carrying the same word
    ' at 4088 and 0 at 4094; a half area has both 8-byte runs at 0x10000 and 0x10010 all 0xFF.
    Private Function Image(name As String, size As Integer, areas As Integer(), Optional half As Integer = -1) As String
        Dim data(size - 1) As Byte
        For i As Integer = 0 To size - 1
            ' The filler counts up modulo 251, so neighbouring bytes never form the 0x34,0x12
            ' marker pair or a 0,0 pair; only the blocks marked below carry them.
            data(i) = CByte(i Mod 251)
        Next
        For Each area As Integer In areas
            ' Each area spans up to 128 KiB but stops at the image end: in a 0x50000-byte image,
            ' an area at 0x40000 gets only its first 16 of 32 blocks.
            For block As Integer = area To Math.Min(area + 131071, size - 1) Step 4096
                data(block + 4088) = &H34 : data(block + 4089) = &H12
                data(block + 4094) = 0 : data(block + 4095) = 0
            Next
        Next
        If half >= 0 Then
            For i As Integer = 0 To 7
                ' Both runs are offsets from the area start: 65536 is 0x10000 and 65552 is
                ' 0x10010.
                data(half + 65536 + i) = 255 : data(half + 65552 + i) = 255
            Next
        End If
        Dim file As String = Path.Combine(folder, name)
        IO.File.WriteAllBytes(file, data)
        Return file
    End Function

    ' Answers the next modal dialog from a timer: the file name, if any, then its accept button;
    ' a message box's text (Mono's msgbox_text) is kept in shownMessage.
    Private Sub Answer(Optional file As String = Nothing)
        ' A Forms timer ticks on this thread, and only while messages are pumped; the modal
        ' dialog's own loop does that pumping.
        Dim timer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim dialog As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                ' While the newest open form is still the main form, the dialog has not appeared
                ' yet, so the timer keeps polling.
                If dialog Is form Then Return
                timer.Stop()
                If file IsNot Nothing Then dialog.ActiveControl.Text = file
                ' The null-conditional leaves shownMessage as Nothing for dialogs that have no
                ' such field, such as file pickers.
                shownMessage = dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(dialog)
                dialog.AcceptButton.PerformClick()
            End Sub
        timer.Start()
    End Sub

    Private Sub Search(file As String)
        form.Drop(file)
        AwaitSearch()
    End Sub

    Private Sub AwaitSearch()
        Dim until As Date = Now.AddSeconds(60)
        ' OpenButton being enabled again signals that the search is over; after 60 seconds the
        ' loop gives up, so a hung search fails the assertions instead of blocking forever.
        While Not Control("OpenButton").Enabled AndAlso Now < until
            Application.DoEvents()
        End While
    End Sub

    Private Function Control(name As String) As Control
        Return form.Controls(name)
    End Function

    Private Function Slice(data As Byte(), start As Integer, length As Integer) As Byte()
        Dim part(length - 1) As Byte
        Array.Copy(data, start, part, 0, length)
        Return part
    End Function

    <Fact>
    Public Sub StartShowsVersionAndDisablesExtractAndInject()
        Assert.Equal("ver-2.0.2", Control("versionlabel").Text)
        Assert.Equal("System Not Used", Control("Label1").Text)
        Assert.False(Control("ExtractB").Enabled)
        Assert.False(Control("InjectB").Enabled)
    End Sub

    <Fact>
    Public Sub OpenButtonListsTheSaveAreasOnly()
        ' The answer is armed before the click because the click opens a modal file dialog and
        ' does not return until the timer closes it.
        Answer(Image("game.gba", 1048576, {&H40000, &HA0000}))
        DirectCast(Control("OpenButton"), Button).PerformClick()
        AwaitSearch()

        Assert.Equal("2 save(s) found: 0x0040000, 0x00A0000.", Control("FoundLabel").Text)
        Assert.Equal("Loading done!" & Done, Control("Label1").Text)
        Assert.True(Control("ExtractB").Enabled)
        Assert.True(Control("InjectB").Enabled)
    End Sub

    <Fact>
    Public Sub DropListsAreasBackToBackAndAtTheEndButNoneCutShort()
        ' 0x40000 and 0x60000 sit back to back, since 0x40000 + 0x20000 = 0x60000, and 0xE0000 +
        ' 0x20000 ends exactly at 1 MiB.
        Search(Image("game.bin", 1048576, {&H40000, &H60000, &HE0000}))

        Assert.Equal("3 save(s) found: 0x0040000, 0x0060000, 0x00E0000.", Control("FoundLabel").Text)
        Assert.Equal("Loading done!" & Done, Control("Label1").Text)

        ' The area at 0x40000 is cut to 64 KiB by the image end, so only the area at 0 is listed.
        Search(Image("cut.bin", &H50000, {0, &H40000}))
        Assert.Equal("1 save(s) found: 0x0000000.", Control("FoundLabel").Text)

        DirectCast(Control("FullSearchRadio"), RadioButton).Checked = True
        ' Even with full search, the area at 0x20000 has only 64 KiB before the end of the
        ' 0x30000-byte image, so it is not listed.
        Search(Image("full.bin", &H30000, {0, &H20000}))
        Assert.Equal("1 save(s) found: 0x0000000.", Control("FoundLabel").Text)
    End Sub

    <Fact>
    Public Sub ImageWithoutAreasFindsNone()
        Search(Image("game.gba", 524288, {}))

        Assert.Equal("Save(s) found: None.", Control("FoundLabel").Text)
        Assert.Equal("No saves found!" & Done, Control("Label1").Text)
        Assert.False(Control("ExtractB").Enabled)
        Assert.False(Control("InjectB").Enabled)
    End Sub

    <Fact>
    Public Sub DroppedSaveIsRefused()
        Search(Image("game.gba", 262144, {0}))
        ' The refusal is a modal message box, so the answer must be armed before the drop; the
        ' refused drop also disables the buttons enabled by the earlier search.
        Answer()
        form.Drop(Path.Combine(folder, "game.sav"))

        Assert.Equal("Drag in an appropriate .gba or .bin!", shownMessage)
        Assert.False(Control("ExtractB").Enabled)
        Assert.False(Control("InjectB").Enabled)
    End Sub

    <Fact>
    Public Sub ExtractWritesEveryFoundSaveMirroringHalfOnes()
        ' The half marker goes into the second area, so its bytes at 0x50000 and 0x50010 become
        ' 0xFF.
        Dim file As String = Image("game.gba", 524288, {0, &H40000}, &H40000)
        Dim data As Byte() = IO.File.ReadAllBytes(file)
        Search(file)
        DirectCast(Control("ExtractB"), Button).PerformClick()

        Dim saves As String() = Directory.GetFiles(folder, "*.sav").Select(AddressOf Path.GetFileName).OrderBy(Function(n) n).ToArray()
        Assert.Equal(2, saves.Length)
        Assert.Matches("^save0-\d{4}-\d\d-\d\d \d\d-\d\d-\d\d-0x0\.sav$", saves(0))
        Assert.Matches("^save1-\d{4}-\d\d-\d\d \d\d-\d\d-\d\d-0x40000-halfpatched\.sav$", saves(1))
        Assert.Equal(Slice(data, 0, 131072), IO.File.ReadAllBytes(Path.Combine(folder, saves(0))))
        Dim lower As Byte() = Slice(data, &H40000, 65536)
        ' A half save is written as its lower 64 KiB twice, for 128 KiB in total.
        Assert.Equal(lower.Concat(lower), IO.File.ReadAllBytes(Path.Combine(folder, saves(1))))
        Assert.Equal("Extraction done!" & Done, Control("Label1").Text)
    End Sub

    <Fact>
    Public Sub DropClearsThePreviousImagesHalfFlags()
        Search(Image("half.gba", 262144, {0}, 0))
        Search(Image("full.gba", 262144, {0}))
        DirectCast(Control("ExtractB"), Button).PerformClick()

        ' Only a plain name is expected, so the half flag set by the first image must not carry
        ' over to the second.
        Assert.Matches("-0x0\.sav$", Directory.GetFiles(folder, "*.sav").Single())
    End Sub

    <Fact>
    Public Sub InjectBacksUpThenWritesTheSaveIntoEveryArea()
        Dim file As String = Image("game.gba", 1048576, {&H40000, &HA0000}, &HA0000)
        Dim before As Byte() = IO.File.ReadAllBytes(file)
        Dim save(131071) As Byte
        For i As Integer = 0 To 131071
            save(i) = CByte(i * 7 Mod 256)
        Next
        IO.File.WriteAllBytes(Path.Combine(folder, "mine.sav"), save)
        Search(file)
        Answer(Path.Combine(folder, "mine.sav"))
        DirectCast(Control("InjectB"), Button).PerformClick()

        ' The backup must hold the image exactly as it was before injection.
        Assert.Equal(before, IO.File.ReadAllBytes(Path.Combine(folder, "game.bak")))
        Dim expected As Byte() = before.ToArray()
        ' In both areas, only the first 64 KiB of the 128 KiB save is expected to land.
        Array.Copy(save, 0, expected, &H40000, 65536)
        Array.Copy(save, 0, expected, &HA0000, 65536)
        Assert.Equal(expected, IO.File.ReadAllBytes(file))
        Assert.Equal("Injection complete!" & Done, Control("Label1").Text)

        file = Image("full.gba", 262144, {0})
        before = IO.File.ReadAllBytes(file)
        IO.File.WriteAllBytes(Path.Combine(folder, "short.sav"), Slice(save, 0, 65536))
        Search(file)
        Answer(Path.Combine(folder, "short.sav"))
        DirectCast(Control("InjectB"), Button).PerformClick()

        ' A 64 KiB save injected into a full area replaces only the first half of it; the rest
        ' keeps its filler.
        Array.Copy(save, 0, before, 0, 65536)
        Assert.Equal(before, IO.File.ReadAllBytes(file))
    End Sub

End Class
