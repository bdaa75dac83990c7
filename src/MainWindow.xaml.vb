' Builds a block of define and Include lines for one chosen hardware part from a single window of
' labels, drop-down lists and text boxes, and appends that block to the output box. Picking a part
' in CB_Define clears the form and calls that part's layout method, which fills the labels and
' lists and shows only the controls it uses. For parts with an interface list, closing CB2 then
' lays out the pin fields. The add button reads the same controls by the same indexes, so the item
' order in each layout method must match the index cases in the Add methods. For fonts, the window
' scans a folder of .inc files under the working directory and reads two numbers from each chosen
' file to fill the pixel and space boxes.
Imports System.IO
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Windows

''' <summary>
''' All state lives in the window's controls and a few fields, with no separate model, so the
''' visible text of a list item is often exactly what gets written out.
''' </summary>
Public Class MainWindow

    Dim DataRows As Integer = 0

    ''' <summary>
    ''' Kept in a field for the life of the window once acquired, so this process keeps owning the
    ''' named mutex and a second launch sees it taken.
    ''' </summary>
    Dim objMutex As Mutex

    ''' <summary>
    ''' -255 can never equal a SelectedIndex, which is -1 or higher, so the first close of a list
    ''' after a reset always counts as a change, even when nothing was picked.
    ''' </summary>
    Dim CBDefineOldIndex As Integer = -255
    Dim CB2OldIndex As Integer = -255
    Dim CB1OldIndex As Integer = -255

    ''' <summary>
    ''' Last values read from a font file; they carry over between files and between calls, so a
    ''' file without a matching line is judged with the earlier number.
    ''' </summary>
    Dim FontSndPixels As Integer
    Dim FontSndSpace As Integer
    ''' <summary>
    ''' Running maxima over the chosen font files, set back to 0 at the start of every
    ''' GetMaxFontValues call.
    ''' </summary>
    Dim FontSndPixelsMax As Integer
    Dim FontSndSpaceMax As Integer

    ''' <summary>
    ''' Claims the single-instance mutex before anything else, so a second copy quits before
    ''' building controls, then hides every optional control and fills the part list.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)

        ' Created without initial ownership; WaitOne with a zero timeout tries to take it and
        ' returns at once, True only when no other process holds it.
        objMutex = New Mutex(False, "SdCardWriteRGB565")
        If objMutex.WaitOne(0, False) = False Then
            ' Closes the handle this copy opened but doesn't own, and the End below stops the
            ' whole program once the message is dismissed, so nothing after it runs for the second
            ' copy.
            objMutex.Close()
            objMutex = Nothing
            MessageBox.Show("ANOTHER INSTANCE IS ALREADY OPEN!")
            End
        End If

        InitializeComponent()
        'Forcing culture for decimal separator
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")

        ' Every list and text box starts hidden; each part's layout method shows only what it
        ' fills, and ClearItems repeats this hiding between parts.
        CB1.Visibility = Visibility.Hidden
        CB2.Visibility = Visibility.Hidden
        CB3.Visibility = Visibility.Hidden
        CB4.Visibility = Visibility.Hidden
        CB5.Visibility = Visibility.Hidden
        CB6.Visibility = Visibility.Hidden
        CB7.Visibility = Visibility.Hidden
        CB8.Visibility = Visibility.Hidden
        CB9.Visibility = Visibility.Hidden
        CB10.Visibility = Visibility.Hidden
        CB11.Visibility = Visibility.Hidden
        Cb12.Visibility = Visibility.Hidden

        TB1.Visibility = Visibility.Hidden
        TB2.Visibility = Visibility.Hidden
        TB3.Visibility = Visibility.Hidden
        TB4.Visibility = Visibility.Hidden
        TB5.Visibility = Visibility.Hidden
        TB6.Visibility = Visibility.Hidden
        TB7.Visibility = Visibility.Hidden
        TB8.Visibility = Visibility.Hidden
        TB9.Visibility = Visibility.Hidden
        TB10.Visibility = Visibility.Hidden
        TB11.Visibility = Visibility.Hidden
        TB13.Visibility = Visibility.Hidden
        TB14.Visibility = Visibility.Hidden


        ' Item order is the part index used by the Select Case blocks in CB_Define_DropDownClosed,
        ' the CB1 and CB2 handlers, BtAddFile_Click and CB11_DropDownClosed, so moving or
        ' inserting an item needs matching changes in all of them.
        CB_Define.Items.Add("Screen")
        CB_Define.Items.Add("Touch")
        CB_Define.Items.Add("MCU")
        CB_Define.Items.Add("SD Card")
        CB_Define.Items.Add("Memory")
        CB_Define.Items.Add("Fonts")


    End Sub

    ''' <summary>
    ''' Runs on every close of the part list, even when the same part is chosen again; the index
    ''' check keeps a reopen without change from wiping values the user has typed.
    ''' </summary>
    Private Sub CB_Define_DropDownClosed(sender As Object, e As EventArgs) Handles CB_Define.DropDownClosed
        If CB_Define.SelectedIndex <> CBDefineOldIndex Then
            ' ClearItems sets CBDefineOldIndex back to -255, so the new index must be stored after
            ' it returns; stored before, the next close would rebuild the form and lose typed
            ' values.
            ClearItems()
            CBDefineOldIndex = CB_Define.SelectedIndex
        Else
            Exit Sub
        End If

        ' Index -1, when the list was closed with nothing chosen, matches no case and leaves the
        ' form blank. Example: choosing the second entry gives index 1, clears the form and calls
        ' Touch.
        Select Case CB_Define.SelectedIndex
            Case 0
                Screen()
            Case 1
                Touch()
            Case 2
                Mcu()
            Case 3
                SdCard()
            Case 4
                Memory()
            Case 5
                Fonts()
        End Select

    End Sub

    ''' <summary>
    ''' Only the Fonts layout reacts to CB1 here, toggling whether the pixel and space boxes can be
    ''' edited; in other parts CB1's choice is read only when the block is added.
    ''' </summary>
    Private Sub CB1_DropDownClosed(sender As Object, e As EventArgs) Handles CB1.DropDownClosed
        Select Case CB_Define.SelectedIndex
            Case 5
                FontSquare()
        End Select
    End Sub

    ''' <summary>
    ''' Lays out pin fields for the chosen interface. MCU, index 2, and Fonts, index 5, have no case
    ''' because neither puts an interface list in CB2.
    ''' </summary>
    Private Sub CB2_DropDownClosed(sender As Object, e As EventArgs) Handles CB2.DropDownClosed

        Select Case CB_Define.SelectedIndex
            Case 0
                ScreenPins()
            Case 1
                TouchPins()
            Case 3
                SdCardPins()
            Case 4
                MemoryPins()
        End Select
    End Sub

    ''' <summary>
    ''' Returns the form to its empty state between parts: labels blanked, lists emptied and hidden,
    ''' and text boxes emptied, hidden and enabled again after Fonts.
    ''' </summary>
    Sub ClearItems()
        'Hide all
        Lb1.Content = ""
        Lb2.Content = ""
        Lb3.Content = ""
        Lb4.Content = ""
        Lb5.Content = ""
        Lb6.Content = ""
        Lb7.Content = ""
        Lb8.Content = ""
        Lb9.Content = ""
        Lb10.Content = ""
        Lb11.Content = ""
        Lb12.Content = ""
        Lb13.Content = ""
        Lb14.Content = ""
        ' Emptying a list also drops its selection, so the Add methods see index -1 until a new
        ' choice is made.
        CB1.Items.Clear()
        CB2.Items.Clear()
        CB3.Items.Clear()
        CB4.Items.Clear()
        CB5.Items.Clear()
        CB6.Items.Clear()
        CB7.Items.Clear()
        CB8.Items.Clear()
        CB9.Items.Clear()
        CB10.Items.Clear()
        CB11.Items.Clear()
        Cb12.Items.Clear()
        ' Text is emptied as well, so values typed for one part never carry into another; each
        ' layout method refills the defaults it needs.
        TB1.Text = ""
        TB2.Text = ""
        TB3.Text = ""
        TB4.Text = ""
        TB5.Text = ""
        TB6.Text = ""
        TB7.Text = ""
        TB8.Text = ""
        TB9.Text = ""
        TB10.Text = ""
        TB11.Text = ""
        TB13.Text = ""
        TB14.Text = ""
        CB1.Visibility = Visibility.Hidden
        CB2.Visibility = Visibility.Hidden
        CB3.Visibility = Visibility.Hidden
        CB4.Visibility = Visibility.Hidden
        CB5.Visibility = Visibility.Hidden
        CB6.Visibility = Visibility.Hidden
        CB7.Visibility = Visibility.Hidden
        CB8.Visibility = Visibility.Hidden
        CB9.Visibility = Visibility.Hidden
        CB10.Visibility = Visibility.Hidden
        CB11.Visibility = Visibility.Hidden
        Cb12.Visibility = Visibility.Hidden
        TB2.IsEnabled = True
        TB3.IsEnabled = True

        TB5.Visibility = Visibility.Hidden
        TB6.Visibility = Visibility.Hidden
        TB7.Visibility = Visibility.Hidden
        TB8.Visibility = Visibility.Hidden
        TB9.Visibility = Visibility.Hidden
        TB10.Visibility = Visibility.Hidden
        TB11.Visibility = Visibility.Hidden

        TB1.Visibility = Visibility.Hidden
        TB2.Visibility = Visibility.Hidden
        TB3.Visibility = Visibility.Hidden
        TB4.Visibility = Visibility.Hidden
        TB5.Visibility = Visibility.Hidden
        TB6.Visibility = Visibility.Hidden
        TB7.Visibility = Visibility.Hidden
        TB8.Visibility = Visibility.Hidden
        TB9.Visibility = Visibility.Hidden
        TB10.Visibility = Visibility.Hidden
        TB11.Visibility = Visibility.Hidden
        TB13.Visibility = Visibility.Hidden
        TB14.Visibility = Visibility.Hidden

        ' Resets all three change trackers so the next close of any list counts as a change;
        ' CB_Define_DropDownClosed stores its own tracker again right after this returns.
        CBDefineOldIndex = -255
        CB2OldIndex = -255
        CB1OldIndex = -255
    End Sub

    ''' <summary>
    ''' Fills the screen layout: controller and interface lists, size and offset boxes with starting
    ''' values, and a yes/no pixel check list. Pin boxes stay hidden until an interface is picked in
    ''' CB2 and ScreenPins runs.
    ''' </summary>
    Sub Screen()
        'The following defined constants must be present:
        '$define TFT_IC               ST7735S
        '$define TFT_COM              SPI_1
        '$define TftScreenWidth       128
        '$define TftScreenHeight      160
        '$define TFT_CS               D15
        '$define TFT_RESET            D16
        '$define TFT_DC               D17
        '$define TFT_MOSI             C6
        '$define TFT_MISO             C7
        '$define TFT_SCLK             C5
        '$define TftWidthOffset       2
        '$define TftHeightOffset      1

        Lb1.Content = "Controller"
        ' AddScreen writes the chosen entry's text as it stands, so renaming an entry changes the
        ' output line.
        CB1.Items.Add("ST7789V")
        CB1.Items.Add("ILI9341")
        CB1.Items.Add("ST7796S")
        CB1.Items.Add("ILI9486")
        CB1.Items.Add("ST7789")
        CB1.Items.Add("ST7735S")
        CB1.Items.Add("ST7796")
        CB1.Items.Add("ILI9488")
        CB1.Items.Add("ST7789VW")
        CB1.Items.Add("GC9A01")
        CB1.Items.Add("NT35510")

        Lb2.Content = "Interface"
        ' Positions matter here: ScreenPins and AddScreen treat indexes 0 to 2 as one pin set and
        ' 3 and 4 as two other sets, while the entry text itself goes into TFT_COM.
        CB2.Items.Add("SPI_1")
        CB2.Items.Add("SPI_2")
        CB2.Items.Add("SPI_SW")
        CB2.Items.Add("PAR_2x8b")
        CB2.Items.Add("PAR_16b")

        Lb3.Content = "Screen Width"
        Lb4.Content = "Screen Height"

        Lb13.Content = "Width Offset"
        Lb14.Content = "Height Offset"

        ' Starting values only; AddScreen writes whatever the boxes hold, trimmed, without
        ' checking that they are numbers.
        TB3.Text = "320"
        TB4.Text = "240"
        TB13.Text = "0"
        TB14.Text = "0"

        Lb12.Content = "Pixel Check"
        ' AddScreen writes 1 only for index 1; index 0 and no choice both give 0.
        Cb12.Items.Add("NO")
        Cb12.Items.Add("YES")

        CB1.Visibility = Visibility.Visible
        CB2.Visibility = Visibility.Visible
        Cb12.Visibility = Visibility.Visible

        TB3.Visibility = Visibility.Visible
        TB4.Visibility = Visibility.Visible
        TB13.Visibility = Visibility.Visible
        TB14.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' Touch layout with one controller and one interface entry. TB11 holds the threshold here,
    ''' which is why TouchPins clears with ClearItemsMod1CB2, a variant that leaves Lb11 and TB11
    ''' alone.
    ''' </summary>
    Sub Touch()
        'The following defined constants must be present:
        '$define TOUCH_IC         XPT2046
        '$define TOUCH_COM        SPI_SW
        '$define T_IRQ            E13
        '$define T_CS             E12
        '$define T_MOSI           E8
        '$define T_MISO           F7
        '$define T_SCLK           E9
        '$define Z_Threshold      800

        Lb1.Content = "Controller"
        CB1.Items.Add("XPT2046")
        Lb2.Content = "Interface"
        ' With a single interface, index 0 is the only case TouchPins and AddTouch handle.
        CB2.Items.Add("SPI_SW")

        Lb3.Content = "Average Points"
        Lb4.Content = "Median Distance"
        Lb11.Content = "Threshold"
        ' Defaults 3 and 16 go to the average points and median distance defines; 800 in TB11 goes
        ' to Z_Threshold.
        TB3.Text = "3"
        TB4.Text = "16"

        TB11.Text = "800"

        CB1.Visibility = Visibility.Visible
        CB2.Visibility = Visibility.Visible

        TB3.Visibility = Visibility.Visible
        TB4.Visibility = Visibility.Visible
        TB11.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' MCU has only a type list; AddMcu turns its position into a number, 0 for the first entry and
    ''' 1 for the second, rather than writing the entry text.
    ''' </summary>
    Sub Mcu()

        Lb1.Content = "Type"
        CB1.Items.Add("8-bit")
        CB1.Items.Add("16-bit")

        CB1.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' SD card layout with a FAT choice and an interface list; the four pin boxes appear when
    ''' SdCardPins sees any interface index from 0 to 2.
    ''' </summary>
    Sub SdCard()

        Lb1.Content = "FAT System"
        CB1.Items.Add("FAT16/32")
        CB1.Items.Add("RAW DATA")
        Lb2.Content = "Interface"
        CB2.Items.Add("SPI_1")
        CB2.Items.Add("SPI_2")
        CB2.Items.Add("SPI_SW")

        CB1.Visibility = Visibility.Visible
        CB2.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' Memory layout. TB9, TB10 and TB11 hold sector count, file count and write delay, so
    ''' MemoryPins clears with ClearItemsMod2CB2, which touches only fields 5 to 8 and keeps these
    ''' three in place.
    ''' </summary>
    Sub Memory()

        Lb1.Content = "Type"
        CB1.Items.Add("FLASH")
        Lb2.Content = "Interface"
        CB2.Items.Add("SPI_1")
        CB2.Items.Add("SPI_2")
        CB2.Items.Add("SPI_SW")
        Lb3.Content = "Page Size"
        Lb4.Content = "Sector Size"
        Lb9.Content = "Sector #"
        Lb10.Content = "File #"
        Lb11.Content = "Write Delay"
        ' Defaults only; AddMemory writes all five boxes whatever interface is chosen.
        TB3.Text = "256"
        TB4.Text = "4096"
        TB9.Text = "2048"
        TB10.Text = "256"
        TB11.Text = "5"

        CB1.Visibility = Visibility.Visible
        CB2.Visibility = Visibility.Visible

        TB3.Visibility = Visibility.Visible
        TB4.Visibility = Visibility.Visible
        TB9.Visibility = Visibility.Visible
        TB10.Visibility = Visibility.Visible
        TB11.Visibility = Visibility.Visible


    End Sub

    ''' <summary>
    ''' Font layout: a smoothing list, the pixel and space boxes, and eight font lists CB4 to CB11
    ''' filled from the SND folder. The pixel and space boxes start disabled and get their values
    ''' from the chosen files through GetMaxFontValues.
    ''' </summary>
    Sub Fonts()

        Lb1.Content = "Smoothing"
        CB1.Items.Add("NO")
        CB1.Items.Add("YES")
        Lb2.Content = "Pixels"
        TB2.Text = "8"
        Lb3.Content = "Space"
        TB3.Text = "8"
        Lb4.Content = "Font"
        Lb5.Content = "Font"
        Lb6.Content = "Font"
        Lb7.Content = "Font"
        Lb8.Content = "Font"
        Lb9.Content = "Font"
        Lb10.Content = "Font"
        Lb11.Content = "Font"
        ' Add blank match
        CB4.Items.Add("")
        ' The blank entry at index 0 of every font list lets a list stay unused; AddFont and
        ' GetMaxFontValues skip any list whose choice is the empty string.
        CB5.Items.Add("")
        CB6.Items.Add("")
        CB7.Items.Add("")
        CB8.Items.Add("")
        CB9.Items.Add("")
        CB10.Items.Add("")
        CB11.Items.Add("")

        ' Specify the folder path
        Dim folderPath As String = Path.Combine(Directory.GetCurrentDirectory(), "Fonts\SND")

        ' Check if the directory exists
        If Directory.Exists(folderPath) Then


            ' The folder is found from the current working directory, not the program's own
            ' folder, so starting the program from elsewhere finds no fonts. SND.inc is left out
            ' by name, ignoring case; every other .inc file becomes a choice.
            Dim incFiles As List(Of String) = Directory.GetFiles(folderPath, "*.inc").Where(Function(file) Not Path.GetFileName(file).Equals("SND.inc", StringComparison.OrdinalIgnoreCase)).ToList()

            ' Filter those matching the pattern "F + number(s) + _"
            Dim matchingFiles = incFiles.Where(Function(file) Regex.IsMatch(Path.GetFileName(file), "^F[0-9]{1,3}_")).OrderBy(Function(file) Integer.Parse(Regex.Match(Path.GetFileName(file), "^F(\d+)_").Groups(1).Value)).ToList()

            ' Get those NOT matching the pattern
            Dim nonMatchingFiles = incFiles.Except(matchingFiles).ToList()

            ' Add matching files first
            For Each file In matchingFiles
                ' Names made of F, one to three digits and an underscore come first, sorted by
                ' that number as an integer: F2_, F10_, F100_ appear in that order, where a text
                ' sort would give F10_, F100_, F2_. F1234_ fails the filter and joins the rest.
                CB4.Items.Add(Path.GetFileName(file))
                CB5.Items.Add(Path.GetFileName(file))
                CB6.Items.Add(Path.GetFileName(file))
                CB7.Items.Add(Path.GetFileName(file))
                CB8.Items.Add(Path.GetFileName(file))
                CB9.Items.Add(Path.GetFileName(file))
                CB10.Items.Add(Path.GetFileName(file))
                CB11.Items.Add(Path.GetFileName(file))
            Next

            ' Add non-matching files at the end
            For Each file In nonMatchingFiles
                ' Other names follow in the order GetFiles returned them, since Except keeps the
                ' first sequence's order. All eight lists get the same set, so one file can be
                ' chosen in several lists and AddFont then includes it more than once.
                CB4.Items.Add(Path.GetFileName(file))
                CB5.Items.Add(Path.GetFileName(file))
                CB6.Items.Add(Path.GetFileName(file))
                CB7.Items.Add(Path.GetFileName(file))
                CB8.Items.Add(Path.GetFileName(file))
                CB9.Items.Add(Path.GetFileName(file))
                CB10.Items.Add(Path.GetFileName(file))
                CB11.Items.Add(Path.GetFileName(file))
            Next

            ' Preselects the first file after the blank entry, in CB4 only, so there is a file to
            ' read; the other seven lists start with no choice.
            CB4.SelectedIndex = 1

            ' Called directly because setting SelectedIndex in code doesn't close a drop-down, so
            ' the CB4 handler isn't raised.
            GetMaxFontValues()

        Else
            ' Without the folder, the lists hold only the blank entry and the pixel and space
            ' boxes keep their default 8.
            MessageBox.Show("The specified directory can't be found." & vbCrLf & "TFT_Graphic_Lib.exe shoud be in folder TftLib.")
        End If

        ' Index 0 means smoothing off, which matches the disabled boxes set below, the same state
        ' FontSquare gives for index 0.
        CB1.SelectedIndex = 0

        CB1.Visibility = Visibility.Visible

        TB2.Visibility = Visibility.Visible
        ' Disabled so the numbers read from the font files stay as read; choosing the second
        ' smoothing entry enables both boxes through FontSquare.
        TB2.IsEnabled = False
        TB3.Visibility = Visibility.Visible
        TB3.IsEnabled = False
        CB4.Visibility = Visibility.Visible
        CB5.Visibility = Visibility.Visible
        CB6.Visibility = Visibility.Visible
        CB7.Visibility = Visibility.Visible
        CB8.Visibility = Visibility.Visible
        CB9.Visibility = Visibility.Visible
        CB10.Visibility = Visibility.Visible
        CB11.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' Shows the pin boxes for the chosen screen interface. The label order here is the order in
    ''' which AddScreen reads TB5 onward, so the two must change together.
    ''' </summary>
    Sub ScreenPins()

        ' ClearItems set CB2OldIndex to -255, so the first interface choice after picking a part
        ' always lays out; ClearItemsCB2 then hides TB5 to TB11 and blanks their labels, giving
        ' each case a clean start.
        If CB2.SelectedIndex <> CB2OldIndex Then
            ClearItemsCB2()
            CB2OldIndex = CB2.SelectedIndex
        Else
            Exit Sub
        End If

        Select Case CB2.SelectedIndex
            ' The three serial entries share six pins in TB5 to TB10.
            Case 0, 1, 2
                Lb5.Content = "TFT CS"
                Lb6.Content = "TFT RESET"
                Lb7.Content = "TFT DC"
                Lb8.Content = "TFT MOSI"
                Lb9.Content = "TFT MISO"
                Lb10.Content = "TFT SCLK"

                TB5.Visibility = Visibility.Visible
                TB6.Visibility = Visibility.Visible
                TB7.Visibility = Visibility.Visible
                TB8.Visibility = Visibility.Visible
                TB9.Visibility = Visibility.Visible
                TB10.Visibility = Visibility.Visible
            ' Index 3 uses seven boxes, TB5 to TB11, with the two data ports first; TB11 is needed
            ' only here among the screen cases.
            Case 3
                Lb5.Content = "TFT DATA L"
                Lb6.Content = "TFT DATA H"
                Lb7.Content = "TFT CS"
                Lb8.Content = "TFT WR"
                Lb9.Content = "TFT RESET"
                Lb10.Content = "TFT DC"
                Lb11.Content = "TFT RD"

                TB5.Visibility = Visibility.Visible
                TB6.Visibility = Visibility.Visible
                TB7.Visibility = Visibility.Visible
                TB8.Visibility = Visibility.Visible
                TB9.Visibility = Visibility.Visible
                TB10.Visibility = Visibility.Visible
                TB11.Visibility = Visibility.Visible
            ' Index 4 takes one data port and five control pins in TB5 to TB10.
            Case 4
                Lb5.Content = "TFT DATA"
                Lb6.Content = "TFT CS"
                Lb7.Content = "TFT WR"
                Lb8.Content = "TFT RESET"
                Lb9.Content = "TFT DC"
                Lb10.Content = "TFT RD"

                TB5.Visibility = Visibility.Visible
                TB6.Visibility = Visibility.Visible
                TB7.Visibility = Visibility.Visible
                TB8.Visibility = Visibility.Visible
                TB9.Visibility = Visibility.Visible
                TB10.Visibility = Visibility.Visible
        End Select


    End Sub

    ''' <summary>
    ''' Touch pins for its one interface; the Mod1 clear stops at field 10, so the threshold box
    ''' TB11 stays visible and keeps its text.
    ''' </summary>
    Sub TouchPins()

        If CB2.SelectedIndex <> CB2OldIndex Then
            ClearItemsMod1CB2()
            CB2OldIndex = CB2.SelectedIndex
        Else
            Exit Sub
        End If

        Select Case CB2.SelectedIndex
            ' Five boxes, TB5 to TB9, which AddTouch reads in this order.
            Case 0
                Lb5.Content = "T CS"
                Lb6.Content = "T IRQ"
                Lb7.Content = "T MOSI"
                Lb8.Content = "T MISO"
                Lb9.Content = "T SCLK"

                TB5.Visibility = Visibility.Visible
                TB6.Visibility = Visibility.Visible
                TB7.Visibility = Visibility.Visible
                TB8.Visibility = Visibility.Visible
                TB9.Visibility = Visibility.Visible
        End Select


    End Sub

    ''' <summary>
    ''' Any of the three SD interfaces shows the same four pin boxes; the list holds no other
    ''' entries.
    ''' </summary>
    Sub SdCardPins()

        If CB2.SelectedIndex <> CB2OldIndex Then
            ClearItemsCB2()
            CB2OldIndex = CB2.SelectedIndex
        Else
            Exit Sub
        End If
        Select Case CB2.SelectedIndex
            Case 0, 1, 2
                Lb5.Content = "SD CS"
                Lb6.Content = "SD MOSI"
                Lb7.Content = "SD MISO"
                Lb8.Content = "SD SCLK"

                TB5.Visibility = Visibility.Visible
                TB6.Visibility = Visibility.Visible
                TB7.Visibility = Visibility.Visible
                TB8.Visibility = Visibility.Visible

        End Select

    End Sub

    ''' <summary>
    ''' Same four-pin layout for each interface, clearing only fields 5 to 8 so the sector, file and
    ''' delay boxes survive an interface change.
    ''' </summary>
    Sub MemoryPins()

        If CB2.SelectedIndex <> CB2OldIndex Then
            ClearItemsMod2CB2()
            CB2OldIndex = CB2.SelectedIndex
        Else
            Exit Sub
        End If

        Select Case CB2.SelectedIndex
            Case 0, 1, 2
                Lb5.Content = "MEM CS"
                Lb6.Content = "MEM MOSI"
                Lb7.Content = "MEM MISO"
                Lb8.Content = "MEM SCLK"

                TB5.Visibility = Visibility.Visible
                TB6.Visibility = Visibility.Visible
                TB7.Visibility = Visibility.Visible
                TB8.Visibility = Visibility.Visible
        End Select


    End Sub

    ''' <summary>
    ''' Smoothing off, index 0, locks the pixel and space boxes to the values read from the font
    ''' files; any other index, including -1 when nothing is chosen, unlocks them for typing.
    ''' </summary>
    Sub FontSquare()

        If CB1.SelectedIndex = 0 Then
            TB2.IsEnabled = False
            TB3.IsEnabled = False
        Else
            TB2.IsEnabled = True
            TB3.IsEnabled = True
        End If

    End Sub

    ''' <summary>
    ''' Clears fields 5 to 11 for the screen and SD pin layouts. Box text is kept and only hidden,
    ''' so returning to an interface shows what was typed before.
    ''' </summary>
    Sub ClearItemsCB2()
        'Hide
        Lb5.Content = ""
        Lb6.Content = ""
        Lb7.Content = ""
        Lb8.Content = ""
        Lb9.Content = ""
        Lb10.Content = ""
        Lb11.Content = ""
        TB5.Visibility = Visibility.Hidden
        TB6.Visibility = Visibility.Hidden
        TB7.Visibility = Visibility.Hidden
        TB8.Visibility = Visibility.Hidden
        TB9.Visibility = Visibility.Hidden
        TB10.Visibility = Visibility.Hidden
        TB11.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Variant for Touch that stops at field 10, keeping the threshold label and box.
    ''' </summary>
    Sub ClearItemsMod1CB2()
        'Hide
        Lb5.Content = ""
        Lb6.Content = ""
        Lb7.Content = ""
        Lb8.Content = ""
        Lb9.Content = ""
        Lb10.Content = ""

        TB5.Visibility = Visibility.Hidden
        TB6.Visibility = Visibility.Hidden
        TB7.Visibility = Visibility.Hidden
        TB8.Visibility = Visibility.Hidden
        TB9.Visibility = Visibility.Hidden
        TB10.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Variant for Memory that stops at field 8, keeping the sector count, file count and write
    ''' delay fields.
    ''' </summary>
    Sub ClearItemsMod2CB2()
        'Hide
        Lb5.Content = ""
        Lb6.Content = ""
        Lb7.Content = ""
        Lb8.Content = ""

        TB5.Visibility = Visibility.Hidden
        TB6.Visibility = Visibility.Hidden
        TB7.Visibility = Visibility.Hidden
        TB8.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Clears the same fields, 5 to 11, as ClearItemsCB2.
    ''' </summary>
    Sub ClearItemsCB1()
        'Hide
        Lb5.Content = ""
        Lb6.Content = ""
        Lb7.Content = ""
        Lb8.Content = ""
        Lb9.Content = ""
        Lb10.Content = ""
        Lb11.Content = ""
        TB5.Visibility = Visibility.Hidden
        TB6.Visibility = Visibility.Hidden
        TB7.Visibility = Visibility.Hidden
        TB8.Visibility = Visibility.Hidden
        TB9.Visibility = Visibility.Hidden
        TB10.Visibility = Visibility.Hidden
        TB11.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Reads the controls as they stand when clicked. Each click appends another block to TBOut, so
    ''' two clicks give the block twice; with no part chosen nothing is written.
    ''' </summary>
    Private Sub BtAddFile_Click(sender As Object, e As RoutedEventArgs) Handles BtAddFile.Click

        Select Case CB_Define.SelectedIndex
            Case 0
                AddScreen()
            Case 1
                AddTouch()
            Case 2
                AddMcu()
            Case 3
                AddSdCard()
            Case 4
                AddMemory()
            Case 5
                AddFont()
        End Select

    End Sub

    ''' <summary>
    ''' Builds the whole screen block in one string and appends it once at the end, so the output
    ''' never holds half a block.
    ''' </summary>
    Sub AddScreen()
        Dim StLine As String
        Dim x As String

        StLine = "'================ TFT SCREEN ================" + vbCrLf

        If CB1.SelectedIndex > -1 Then

            ' Takes the entry's own text; with nothing chosen x is empty and the define line ends
            ' after its padding.
            x = CB1.Items(CB1.SelectedIndex)

        Else
            x = ""
        End If

        StLine = StLine + "$define TFT_IC               " + x + vbCrLf

        If CB2.SelectedIndex > -1 Then

            x = CB2.Items(CB2.SelectedIndex)

        Else
            x = ""
        End If

        StLine = StLine + "$define TFT_COM              " + x + vbCrLf
        ' Trim drops spaces around typed values; no number check is made, so any text passes
        ' through.
        StLine = StLine + "$define TftScreenWidth       " + Trim(TB3.Text) + vbCrLf
        StLine = StLine + "$define TftScreenHeight      " + Trim(TB4.Text) + vbCrLf
        StLine = StLine + "$define TftWidthOffset       " + Trim(TB13.Text) + vbCrLf
        StLine = StLine + "$define TftHeightOffset      " + Trim(TB14.Text) + vbCrLf

        ' Must follow the same index split ScreenPins used to label TB5 onward: TB5 means the chip
        ' select for serial but the low data port for index 3 and the data port for index 4.
        Select Case CB2.SelectedIndex
            Case 0, 1, 2
                StLine = StLine + "$define TFT_CS               " + Trim(TB5.Text) + vbCrLf
                StLine = StLine + "$define TFT_RESET            " + Trim(TB6.Text) + vbCrLf
                StLine = StLine + "$define TFT_DC               " + Trim(TB7.Text) + vbCrLf
                StLine = StLine + "$define TFT_MOSI             " + Trim(TB8.Text) + vbCrLf
                StLine = StLine + "$define TFT_MISO             " + Trim(TB9.Text) + vbCrLf
                StLine = StLine + "$define TFT_SCLK             " + Trim(TB10.Text) + vbCrLf
                ' Repeats MOSI, MISO and SCLK under names with a leading underscore, prefixing the
                ' pin text with one as well: pin A5 gives _A5.
                StLine = StLine + "$define _TFT_MOSI            _" + Trim(TB8.Text) + vbCrLf
                StLine = StLine + "$define _TFT_MISO            _" + Trim(TB9.Text) + vbCrLf
                StLine = StLine + "$define _TFT_SCLK            _" + Trim(TB10.Text) + vbCrLf
            Case 3
                StLine = StLine + "$define TftDataLowByte       " + Trim(TB5.Text) + vbCrLf
                StLine = StLine + "$define TftDataHighByte      " + Trim(TB6.Text) + vbCrLf
                StLine = StLine + "$define TFT_CS               " + Trim(TB7.Text) + vbCrLf
                StLine = StLine + "$define TFT_WR               " + Trim(TB8.Text) + vbCrLf
                StLine = StLine + "$define TFT_RESET            " + Trim(TB9.Text) + vbCrLf
                StLine = StLine + "$define TFT_DC               " + Trim(TB10.Text) + vbCrLf
                StLine = StLine + "$define TFT_RD               " + Trim(TB11.Text) + vbCrLf
            Case 4
                StLine = StLine + "$define TftDataWord          " + Trim(TB5.Text) + vbCrLf
                StLine = StLine + "$define TFT_CS               " + Trim(TB6.Text) + vbCrLf
                StLine = StLine + "$define TFT_WR               " + Trim(TB7.Text) + vbCrLf
                StLine = StLine + "$define TFT_RESET            " + Trim(TB8.Text) + vbCrLf
                StLine = StLine + "$define TFT_DC               " + Trim(TB9.Text) + vbCrLf
                StLine = StLine + "$define TFT_RD               " + Trim(TB10.Text) + vbCrLf
        End Select

        If Cb12.SelectedIndex = 1 Then
            StLine = StLine + "$define TftPixelCheck        1" + vbCrLf
        Else
            StLine = StLine + "$define TftPixelCheck        0" + vbCrLf
        End If

        ' Blank line separating this block from the next one appended.
        StLine = StLine + vbCrLf

        ' AppendText adds to the end, so earlier blocks in TBOut are kept.
        TBOut.AppendText(StLine)

    End Sub

    ''' <summary>
    ''' Touch block; pin lines come only for interface index 0, so with no interface chosen the
    ''' block holds the settings but no pins.
    ''' </summary>
    Sub AddTouch()
        Dim StLine As String
        Dim x As String

        StLine = "'================ TFT TOUCH ================" + vbCrLf

        If CB1.SelectedIndex > -1 Then

            x = CB1.Items(CB1.SelectedIndex)

        Else
            x = ""
        End If

        StLine = StLine + "$define TOUCH_IC             " + x + vbCrLf

        If CB2.SelectedIndex > -1 Then

            x = CB2.Items(CB2.SelectedIndex)

        Else
            x = ""
        End If

        StLine = StLine + "$define TOUCH_COM            " + x + vbCrLf
        ' Reads TB11, TB3 and TB4, the threshold, average points and median distance boxes set up
        ' in Touch.
        StLine = StLine + "$define Z_Threshold          " + Trim(TB11.Text) + vbCrLf
        StLine = StLine + "$define TouchAveragePoints   " + Trim(TB3.Text) + vbCrLf
        StLine = StLine + "$define TouchMedianDistance  " + Trim(TB4.Text) + vbCrLf

        Select Case CB2.SelectedIndex
            Case 0
                StLine = StLine + "$define T_CS                 " + Trim(TB5.Text) + vbCrLf
                StLine = StLine + "$define T_IRQ                " + Trim(TB6.Text) + vbCrLf
                StLine = StLine + "$define T_MOSI               " + Trim(TB7.Text) + vbCrLf
                StLine = StLine + "$define T_MISO               " + Trim(TB8.Text) + vbCrLf
                StLine = StLine + "$define T_SCLK               " + Trim(TB9.Text) + vbCrLf
                ' Underscore copies for the three serial bus lines, built as in AddScreen.
                StLine = StLine + "$define _T_MOSI              _" + Trim(TB7.Text) + vbCrLf
                StLine = StLine + "$define _T_MISO              _" + Trim(TB8.Text) + vbCrLf
                StLine = StLine + "$define _T_SCLK              _" + Trim(TB9.Text) + vbCrLf
        End Select

        StLine = StLine + vbCrLf

        TBOut.AppendText(StLine)

    End Sub

    ''' <summary>
    ''' Writes McuType as a number from the list position rather than the entry text.
    ''' </summary>
    Sub AddMcu()
        Dim StLine As String
        Dim x As String

        StLine = "'================ MCU ================" + vbCrLf

        If CB1.SelectedIndex > -1 Then

            If CB1.SelectedIndex = 0 Then
                x = "0"
            ElseIf CB1.SelectedIndex = 1 Then
                x = "1"
            End If

        Else
            x = ""
        End If

        StLine = StLine + "$define McuType              " + x + vbCrLf

        StLine = StLine + vbCrLf

        TBOut.AppendText(StLine)

    End Sub

    ''' <summary>
    ''' SD block. SDCardUsed is written as 1 every time, and the pin lines are written whether or
    ''' not an interface was chosen, from TB5 to TB8 even while hidden.
    ''' </summary>
    Sub AddSdCard()
        Dim StLine As String
        Dim x As String

        StLine = "'================ SD CARD ================" + vbCrLf

        StLine = StLine + "$define SDCardUsed           1" + vbCrLf

        If CB1.SelectedIndex > -1 Then

            ' Index 0, the FAT entry, gives 1; the other entry gives 0.
            If CB1.SelectedIndex = 0 Then
                x = "1"    'FAT
            Else
                x = "0"    'RAWDATA
            End If

        Else
            x = ""
        End If

        StLine = StLine + "$define SDCardFatUsed        " + x + vbCrLf

        If CB2.SelectedIndex > -1 Then

            x = CB2.Items(CB2.SelectedIndex)

        Else
            x = ""
        End If

        StLine = StLine + "$define SD_COM               " + x + vbCrLf
        ' The box labelled SD MOSI, TB6, is written as SD_SDO and the one labelled SD MISO, TB7,
        ' as SD_SDI, so the labels in SdCardPins and these lines must stay paired.
        StLine = StLine + "$define SD_CS                " + Trim(TB5.Text) + vbCrLf
        StLine = StLine + "$define SD_SDO               " + Trim(TB6.Text) + vbCrLf
        StLine = StLine + "$define SD_SDI               " + Trim(TB7.Text) + vbCrLf
        StLine = StLine + "$define SD_CLK               " + Trim(TB8.Text) + vbCrLf
        StLine = StLine + "$define _SD_SDO              _" + Trim(TB6.Text) + vbCrLf
        StLine = StLine + "$define _SD_SDI              _" + Trim(TB7.Text) + vbCrLf
        StLine = StLine + "$define _SD_CLK              _" + Trim(TB8.Text) + vbCrLf

        StLine = StLine + vbCrLf

        TBOut.AppendText(StLine)

    End Sub

    ''' <summary>
    ''' Memory block: a numeric type from the list position, the interface and its pins, then the
    ''' size, count and delay lines last.
    ''' </summary>
    Sub AddMemory()
        Dim StLine As String
        Dim x As String

        StLine = "'================ MEMORY ================" + vbCrLf

        If CB1.SelectedIndex > -1 Then

            If CB1.SelectedIndex = 0 Then
                x = "2" 'FLASH
            Else
                x = "1" 'EEPROM
            End If

        Else
            x = ""
        End If

        StLine = StLine + "$define MemoryType           " + x + vbCrLf

        If CB2.SelectedIndex > -1 Then

            x = CB2.Items(CB2.SelectedIndex)

        Else
            x = ""
        End If

        StLine = StLine + "$define MEM_COM              " + x + vbCrLf

        ' Pins only for interface indexes 0 to 2; with none chosen, MEM_COM is empty and no pin
        ' lines appear, but the five size lines below still do.
        Select Case CB2.SelectedIndex
            Case 0, 1, 2
                StLine = StLine + "$define MEM_CS               " + Trim(TB5.Text) + vbCrLf
                StLine = StLine + "$define MEM_MOSI             " + Trim(TB6.Text) + vbCrLf
                StLine = StLine + "$define MEM_MISO             " + Trim(TB7.Text) + vbCrLf
                StLine = StLine + "$define MEM_SCLK             " + Trim(TB8.Text) + vbCrLf
                StLine = StLine + "$define _MEM_MOSI            _" + Trim(TB6.Text) + vbCrLf
                StLine = StLine + "$define _MEM_MISO            _" + Trim(TB7.Text) + vbCrLf
                StLine = StLine + "$define _MEM_SCLK            _" + Trim(TB8.Text) + vbCrLf
        End Select

        ' TB3, TB4, TB9, TB10 and TB11 hold page size, sector size, sector count, file count and
        ' write delay as set up in Memory.
        StLine = StLine + "$define MEM_PAGE_SIZE        " + Trim(TB3.Text) + vbCrLf
        StLine = StLine + "$define MEM_SECTOR_SIZE      " + Trim(TB4.Text) + vbCrLf
        StLine = StLine + "$define MEM_SECTOR_COUNT     " + Trim(TB9.Text) + vbCrLf
        StLine = StLine + "$define MEM_FILE_COUNT       " + Trim(TB10.Text) + vbCrLf
        StLine = StLine + "$define MEM_WRITE_DELAY      " + Trim(TB11.Text) + vbCrLf

        StLine = StLine + vbCrLf

        TBOut.AppendText(StLine)

    End Sub

    ''' <summary>
    ''' Writes one Include for each font box whose entry is not blank, in box order from CB4 to
    ''' CB11, then the main library include last. Paths use the fixed relative prefix
    ''' TftLib\Fonts\SND\, independent of the working directory used when reading the files.
    ''' </summary>
    Sub AddFont()
        Dim StLine As String
        Dim x As String

        StLine = "'================ FONT ================" + vbCrLf

        ' FontSmooth is 0 for the first entry and 1 for any other; no choice writes an empty
        ' value.
        If CB1.SelectedIndex > -1 Then
            If CB1.SelectedIndex = 0 Then
                x = "0"
            Else
                x = "1"
            End If
        Else
            x = ""
        End If

        StLine = StLine + "$define FontSmooth           " + x + vbCrLf
        ' Written from the boxes, so they hold either the maxima found by GetMaxFontValues or,
        ' with smoothing on, whatever the user typed.
        StLine = StLine + "$define FontMaxPixels        " + Trim(TB2.Text) + vbCrLf
        StLine = StLine + "$define FontMaxSpace         " + Trim(TB3.Text) + vbCrLf

        ' Lists left on the blank entry add no line. Example: CB4 on a file and CB5 to CB11 blank
        ' give one font Include before the library Include.
        If CB4.SelectedItem <> "" Then
            StLine = StLine & "Include                      " & ControlChars.Quote & "TftLib\Fonts\SND\" & CB4.SelectedItem & ControlChars.Quote & vbCrLf
        End If

        If CB5.SelectedItem <> "" Then
            StLine = StLine & "Include                      " & ControlChars.Quote & "TftLib\Fonts\SND\" & CB5.SelectedItem & ControlChars.Quote & vbCrLf
        End If

        If CB6.SelectedItem <> "" Then
            StLine = StLine & "Include                      " & ControlChars.Quote & "TftLib\Fonts\SND\" & CB6.SelectedItem & ControlChars.Quote & vbCrLf
        End If

        If CB7.SelectedItem <> "" Then
            StLine = StLine & "Include                      " & ControlChars.Quote & "TftLib\Fonts\SND\" & CB7.SelectedItem & ControlChars.Quote & vbCrLf
        End If

        If CB8.SelectedItem <> "" Then
            StLine = StLine & "Include                      " & ControlChars.Quote & "TftLib\Fonts\SND\" & CB8.SelectedItem & ControlChars.Quote & vbCrLf
        End If

        If CB9.SelectedItem <> "" Then
            StLine = StLine & "Include                      " & ControlChars.Quote & "TftLib\Fonts\SND\" & CB9.SelectedItem & ControlChars.Quote & vbCrLf
        End If

        If CB10.SelectedItem <> "" Then
            StLine = StLine & "Include                      " & ControlChars.Quote & "TftLib\Fonts\SND\" & CB10.SelectedItem & ControlChars.Quote & vbCrLf
        End If

        If CB11.SelectedItem <> "" Then
            StLine = StLine & "Include                      " & ControlChars.Quote & "TftLib\Fonts\SND\" & CB11.SelectedItem & ControlChars.Quote & vbCrLf
        End If

        StLine = StLine + vbCrLf + "Include                      " + ControlChars.Quote + "TftLib\TFT_Graphic_Lib.Inc" + ControlChars.Quote + vbCrLf

        StLine = StLine + vbCrLf

        TBOut.AppendText(StLine)

    End Sub

    ''' <summary>
    ''' Reads each chosen font file, CB4 to CB11 in turn, and keeps the largest pixel and space
    ''' values among files whose two values are equal, then puts them in TB2 and TB3. Blank lists
    ''' are skipped; a missing file or empty name ends the call early and leaves both boxes as they
    ''' were.
    ''' </summary>
    Sub GetMaxFontValues()

        ' Reset per call, so the result describes only the current choices: clearing a list can
        ' lower it.
        FontSndPixelsMax = 0
        FontSndSpaceMax = 0

        ' Each of the eight blocks below repeats these steps for its own list.
        If CB4.SelectedItem <> "" Then
            ' Get the selected file name from the ComboBox
            Dim selectedFileName As String = Me.CB4.SelectedItem?.ToString()

            ' Validate the file name
            If String.IsNullOrEmpty(selectedFileName) Then
                MessageBox.Show("Please select a file.")
                ' Exit Sub skips the remaining lists and the final write to TB2 and TB3.
                Exit Sub
            End If

            ' Construct the full path to the selected file
            Dim fontSndPath As String = Path.Combine(Directory.GetCurrentDirectory(), "Fonts\SND", selectedFileName)

            ' Check if the selected file exists
            If Not File.Exists(fontSndPath) Then
                ' Same early exit when the file has gone since the lists were filled; the path is
                ' built from the working directory as in Fonts.
                MessageBox.Show("The selected file does not exist.")
                Exit Sub
            End If

            ' Define the Regex patterns
            Dim FontSndSpacePattern As String = "FontSndSpace.*?=(\d+)"
            ' Both patterns run on the line with spaces removed, so "Const FontSndSpace = 12"
            ' becomes "ConstFontSndSpace=12" and group 1 captures 12. Tabs are not removed, so an
            ' equals sign followed by a tab before the digits doesn't match.
            Dim FontSndPixelsPattern As String = "FontSndPixels.*?=(\d+)"

            ' Read the selected .inc file and process its lines
            For Each line As String In File.ReadLines(fontSndPath)
                ' Remove all spaces from the line
                Dim cleanedLine As String = line.Replace(" ", "")

                ' Check for a match with the FontSndSpace pattern
                Dim matchSpace = Regex.Match(cleanedLine, FontSndSpacePattern)
                If matchSpace.Success Then
                    ' The last matching line in the file wins. Only the digit run is parsed, so
                    ' there is no sign; a run too long for Integer makes Integer.Parse throw
                    ' OverflowException, which this method doesn't catch.
                    FontSndSpace = Integer.Parse(matchSpace.Groups(1).Value)
                End If

                ' Check for a match with the FontSndPixels pattern
                Dim matchPixels = Regex.Match(cleanedLine, FontSndPixelsPattern)
                If matchPixels.Success Then
                    FontSndPixels = Integer.Parse(matchPixels.Groups(1).Value)
                End If
            Next

            ' Files whose pixel and space values differ don't count toward the maxima. Example:
            ' files with 8 and 8, 16 and 16, 12 and 14 give 16 for both.
            If FontSndPixels = FontSndSpace Then
                ' Get max values pf FontSndPixels  and FontSndSpace
                If FontSndPixelsMax < FontSndPixels Then
                    FontSndPixelsMax = FontSndPixels
                End If
                If FontSndSpaceMax < FontSndSpace Then
                    FontSndSpaceMax = FontSndSpace
                End If
            End If
        End If

        ' Same steps for CB5; FontSndPixels and FontSndSpace still hold CB4's values until this
        ' file's lines overwrite them.
        If CB5.SelectedItem <> "" Then
            ' Get the selected file name from the ComboBox
            Dim selectedFileName As String = Me.CB5.SelectedItem?.ToString()

            ' Validate the file name
            If String.IsNullOrEmpty(selectedFileName) Then
                MessageBox.Show("Please select a file.")
                Exit Sub
            End If

            ' Construct the full path to the selected file
            Dim fontSndPath As String = Path.Combine(Directory.GetCurrentDirectory(), "Fonts\SND", selectedFileName)

            ' Check if the selected file exists
            If Not File.Exists(fontSndPath) Then
                MessageBox.Show("The selected file does not exist.")
                Exit Sub
            End If

            ' Define the Regex patterns
            Dim FontSndSpacePattern As String = "FontSndSpace.*?=(\d+)"
            Dim FontSndPixelsPattern As String = "FontSndPixels.*?=(\d+)"

            ' Read the selected .inc file and process its lines
            For Each line As String In File.ReadLines(fontSndPath)
                ' Remove all spaces from the line
                Dim cleanedLine As String = line.Replace(" ", "")

                ' Check for a match with the FontSndSpace pattern
                Dim matchSpace = Regex.Match(cleanedLine, FontSndSpacePattern)
                If matchSpace.Success Then
                    FontSndSpace = Integer.Parse(matchSpace.Groups(1).Value)
                End If

                ' Check for a match with the FontSndPixels pattern
                Dim matchPixels = Regex.Match(cleanedLine, FontSndPixelsPattern)
                If matchPixels.Success Then
                    FontSndPixels = Integer.Parse(matchPixels.Groups(1).Value)
                End If
            Next

            If FontSndPixels = FontSndSpace Then
                ' Get max values pf FontSndPixels  and FontSndSpace
                If FontSndPixelsMax < FontSndPixels Then
                    FontSndPixelsMax = FontSndPixels
                End If
                If FontSndSpaceMax < FontSndSpace Then
                    FontSndSpaceMax = FontSndSpace
                End If
            End If
        End If

        If CB6.SelectedItem <> "" Then
            ' Get the selected file name from the ComboBox
            Dim selectedFileName As String = Me.CB6.SelectedItem?.ToString()

            ' Validate the file name
            If String.IsNullOrEmpty(selectedFileName) Then
                MessageBox.Show("Please select a file.")
                Exit Sub
            End If

            ' Construct the full path to the selected file
            Dim fontSndPath As String = Path.Combine(Directory.GetCurrentDirectory(), "Fonts\SND", selectedFileName)

            ' Check if the selected file exists
            If Not File.Exists(fontSndPath) Then
                MessageBox.Show("The selected file does not exist.")
                Exit Sub
            End If

            ' Define the Regex patterns
            Dim FontSndSpacePattern As String = "FontSndSpace.*?=(\d+)"
            Dim FontSndPixelsPattern As String = "FontSndPixels.*?=(\d+)"

            ' Read the selected .inc file and process its lines
            For Each line As String In File.ReadLines(fontSndPath)
                ' Remove all spaces from the line
                Dim cleanedLine As String = line.Replace(" ", "")

                ' Check for a match with the FontSndSpace pattern
                Dim matchSpace = Regex.Match(cleanedLine, FontSndSpacePattern)
                If matchSpace.Success Then
                    FontSndSpace = Integer.Parse(matchSpace.Groups(1).Value)
                End If

                ' Check for a match with the FontSndPixels pattern
                Dim matchPixels = Regex.Match(cleanedLine, FontSndPixelsPattern)
                If matchPixels.Success Then
                    FontSndPixels = Integer.Parse(matchPixels.Groups(1).Value)
                End If
            Next

            If FontSndPixels = FontSndSpace Then
                ' Get max values pf FontSndPixels  and FontSndSpace
                If FontSndPixelsMax < FontSndPixels Then
                    FontSndPixelsMax = FontSndPixels
                End If
                If FontSndSpaceMax < FontSndSpace Then
                    FontSndSpaceMax = FontSndSpace
                End If
            End If
        End If

        ' Same for CB7; a file with no FontSndPixels line is judged with the number left from an
        ' earlier list or call.
        If CB7.SelectedItem <> "" Then
            ' Get the selected file name from the ComboBox
            Dim selectedFileName As String = Me.CB7.SelectedItem?.ToString()

            ' Validate the file name
            If String.IsNullOrEmpty(selectedFileName) Then
                MessageBox.Show("Please select a file.")
                Exit Sub
            End If

            ' Construct the full path to the selected file
            Dim fontSndPath As String = Path.Combine(Directory.GetCurrentDirectory(), "Fonts\SND", selectedFileName)

            ' Check if the selected file exists
            If Not File.Exists(fontSndPath) Then
                MessageBox.Show("The selected file does not exist.")
                Exit Sub
            End If

            ' Define the Regex patterns
            Dim FontSndSpacePattern As String = "FontSndSpace.*?=(\d+)"
            Dim FontSndPixelsPattern As String = "FontSndPixels.*?=(\d+)"

            ' Read the selected .inc file and process its lines
            For Each line As String In File.ReadLines(fontSndPath)
                ' Remove all spaces from the line
                Dim cleanedLine As String = line.Replace(" ", "")

                ' Check for a match with the FontSndSpace pattern
                Dim matchSpace = Regex.Match(cleanedLine, FontSndSpacePattern)
                If matchSpace.Success Then
                    FontSndSpace = Integer.Parse(matchSpace.Groups(1).Value)
                End If

                ' Check for a match with the FontSndPixels pattern
                Dim matchPixels = Regex.Match(cleanedLine, FontSndPixelsPattern)
                If matchPixels.Success Then
                    FontSndPixels = Integer.Parse(matchPixels.Groups(1).Value)
                End If
            Next

            If FontSndPixels = FontSndSpace Then
                ' Get max values pf FontSndPixels  and FontSndSpace
                If FontSndPixelsMax < FontSndPixels Then
                    FontSndPixelsMax = FontSndPixels
                End If
                If FontSndSpaceMax < FontSndSpace Then
                    FontSndSpaceMax = FontSndSpace
                End If
            End If
        End If

        If CB8.SelectedItem <> "" Then
            ' Get the selected file name from the ComboBox
            Dim selectedFileName As String = Me.CB8.SelectedItem?.ToString()

            ' Validate the file name
            If String.IsNullOrEmpty(selectedFileName) Then
                MessageBox.Show("Please select a file.")
                Exit Sub
            End If

            ' Construct the full path to the selected file
            Dim fontSndPath As String = Path.Combine(Directory.GetCurrentDirectory(), "Fonts\SND", selectedFileName)

            ' Check if the selected file exists
            If Not File.Exists(fontSndPath) Then
                MessageBox.Show("The selected file does not exist.")
                Exit Sub
            End If

            ' Define the Regex patterns
            Dim FontSndSpacePattern As String = "FontSndSpace.*?=(\d+)"
            Dim FontSndPixelsPattern As String = "FontSndPixels.*?=(\d+)"

            ' Read the selected .inc file and process its lines
            For Each line As String In File.ReadLines(fontSndPath)
                ' Remove all spaces from the line
                Dim cleanedLine As String = line.Replace(" ", "")

                ' Check for a match with the FontSndSpace pattern
                Dim matchSpace = Regex.Match(cleanedLine, FontSndSpacePattern)
                If matchSpace.Success Then
                    FontSndSpace = Integer.Parse(matchSpace.Groups(1).Value)
                End If

                ' Check for a match with the FontSndPixels pattern
                Dim matchPixels = Regex.Match(cleanedLine, FontSndPixelsPattern)
                If matchPixels.Success Then
                    FontSndPixels = Integer.Parse(matchPixels.Groups(1).Value)
                End If
            Next

            If FontSndPixels = FontSndSpace Then
                ' Get max values pf FontSndPixels  and FontSndSpace
                If FontSndPixelsMax < FontSndPixels Then
                    FontSndPixelsMax = FontSndPixels
                End If
                If FontSndSpaceMax < FontSndSpace Then
                    FontSndSpaceMax = FontSndSpace
                End If
            End If
        End If

        ' Same for CB9, under the same early-exit rules.
        If CB9.SelectedItem <> "" Then
            ' Get the selected file name from the ComboBox
            Dim selectedFileName As String = Me.CB9.SelectedItem?.ToString()

            ' Validate the file name
            If String.IsNullOrEmpty(selectedFileName) Then
                MessageBox.Show("Please select a file.")
                Exit Sub
            End If

            ' Construct the full path to the selected file
            Dim fontSndPath As String = Path.Combine(Directory.GetCurrentDirectory(), "Fonts\SND", selectedFileName)

            ' Check if the selected file exists
            If Not File.Exists(fontSndPath) Then
                MessageBox.Show("The selected file does not exist.")
                Exit Sub
            End If

            ' Define the Regex patterns
            Dim FontSndSpacePattern As String = "FontSndSpace.*?=(\d+)"
            Dim FontSndPixelsPattern As String = "FontSndPixels.*?=(\d+)"

            ' Read the selected .inc file and process its lines
            For Each line As String In File.ReadLines(fontSndPath)

                ' Remove all spaces from the line
                Dim cleanedLine As String = line.Replace(" ", "")

                ' Check for a match with the FontSndSpace pattern
                Dim matchSpace = Regex.Match(cleanedLine, FontSndSpacePattern)
                If matchSpace.Success Then
                    FontSndSpace = Integer.Parse(matchSpace.Groups(1).Value)
                End If

                ' Check for a match with the FontSndPixels pattern
                Dim matchPixels = Regex.Match(cleanedLine, FontSndPixelsPattern)
                If matchPixels.Success Then
                    FontSndPixels = Integer.Parse(matchPixels.Groups(1).Value)
                End If
            Next

            If FontSndPixels = FontSndSpace Then
                ' Get max values pf FontSndPixels  and FontSndSpace
                If FontSndPixelsMax < FontSndPixels Then
                    FontSndPixelsMax = FontSndPixels
                End If
                If FontSndSpaceMax < FontSndSpace Then
                    FontSndSpaceMax = FontSndSpace
                End If
            End If
        End If

        If CB10.SelectedItem <> "" Then
            ' Get the selected file name from the ComboBox
            Dim selectedFileName As String = Me.CB10.SelectedItem?.ToString()

            ' Validate the file name
            If String.IsNullOrEmpty(selectedFileName) Then
                MessageBox.Show("Please select a file.")
                Exit Sub
            End If

            ' Construct the full path to the selected file
            Dim fontSndPath As String = Path.Combine(Directory.GetCurrentDirectory(), "Fonts\SND", selectedFileName)

            ' Check if the selected file exists
            If Not File.Exists(fontSndPath) Then
                MessageBox.Show("The selected file does not exist.")
                Exit Sub
            End If

            ' Define the Regex patterns
            Dim FontSndSpacePattern As String = "FontSndSpace.*?=(\d+)"
            Dim FontSndPixelsPattern As String = "FontSndPixels.*?=(\d+)"

            ' Read the selected .inc file and process its lines
            For Each line As String In File.ReadLines(fontSndPath)
                ' Remove all spaces from the line
                Dim cleanedLine As String = line.Replace(" ", "")

                ' Check for a match with the FontSndSpace pattern
                Dim matchSpace = Regex.Match(cleanedLine, FontSndSpacePattern)
                If matchSpace.Success Then
                    FontSndSpace = Integer.Parse(matchSpace.Groups(1).Value)
                End If

                ' Check for a match with the FontSndPixels pattern
                Dim matchPixels = Regex.Match(cleanedLine, FontSndPixelsPattern)
                If matchPixels.Success Then
                    FontSndPixels = Integer.Parse(matchPixels.Groups(1).Value)
                End If
            Next

            If FontSndPixels = FontSndSpace Then
                ' Get max values pf FontSndPixels  and FontSndSpace
                If FontSndPixelsMax < FontSndPixels Then
                    FontSndPixelsMax = FontSndPixels
                End If
                If FontSndSpaceMax < FontSndSpace Then
                    FontSndSpaceMax = FontSndSpace
                End If
            End If
        End If

        ' Same for CB11, the last list read.
        If CB11.SelectedItem <> "" Then
            ' Get the selected file name from the ComboBox
            Dim selectedFileName As String = Me.CB11.SelectedItem?.ToString()

            ' Validate the file name
            If String.IsNullOrEmpty(selectedFileName) Then
                MessageBox.Show("Please select a file.")
                Exit Sub
            End If

            ' Construct the full path to the selected file
            Dim fontSndPath As String = Path.Combine(Directory.GetCurrentDirectory(), "Fonts\SND", selectedFileName)

            ' Check if the selected file exists
            If Not File.Exists(fontSndPath) Then
                MessageBox.Show("The selected file does not exist.")
                Exit Sub
            End If

            ' Define the Regex patterns
            Dim FontSndSpacePattern As String = "FontSndSpace.*?=(\d+)"
            Dim FontSndPixelsPattern As String = "FontSndPixels.*?=(\d+)"

            ' Read the selected .inc file and process its lines
            For Each line As String In File.ReadLines(fontSndPath)
                ' Remove all spaces from the line
                Dim cleanedLine As String = line.Replace(" ", "")

                ' Check for a match with the FontSndSpace pattern
                Dim matchSpace = Regex.Match(cleanedLine, FontSndSpacePattern)
                If matchSpace.Success Then
                    FontSndSpace = Integer.Parse(matchSpace.Groups(1).Value)
                End If

                ' Check for a match with the FontSndPixels pattern
                Dim matchPixels = Regex.Match(cleanedLine, FontSndPixelsPattern)
                If matchPixels.Success Then
                    FontSndPixels = Integer.Parse(matchPixels.Groups(1).Value)
                End If
            Next

            If FontSndPixels = FontSndSpace Then
                ' Get max values pf FontSndPixels  and FontSndSpace
                If FontSndPixelsMax < FontSndPixels Then
                    FontSndPixelsMax = FontSndPixels
                End If
                If FontSndSpaceMax < FontSndSpace Then
                    FontSndSpaceMax = FontSndSpace
                End If
            End If
        End If

        ' Both maxima start at 0 and rise only from files whose two values are equal, so they stay
        ' equal and this test holds whenever it is reached; with no usable file both boxes get 0.
        If FontSndPixelsMax = FontSndSpaceMax Then
            ' Output the result
            TB2.Text = FontSndPixelsMax.ToString()
            TB3.Text = FontSndSpaceMax.ToString()
        End If
    End Sub
    ''' <summary>
    ''' CB4 to CB10 recompute on every close of their list, even with no change; these lists are
    ''' made visible only by the Fonts layout.
    ''' </summary>
    Private Sub CB4_DropDownClosed(sender As Object, e As EventArgs) Handles CB4.DropDownClosed
        GetMaxFontValues()
    End Sub

    Private Sub CB5_DropDownClosed(sender As Object, e As EventArgs) Handles CB5.DropDownClosed
        GetMaxFontValues()
    End Sub

    Private Sub CB6_DropDownClosed(sender As Object, e As EventArgs) Handles CB6.DropDownClosed
        GetMaxFontValues()
    End Sub

    Private Sub CB7_DropDownClosed(sender As Object, e As EventArgs) Handles CB7.DropDownClosed
        GetMaxFontValues()
    End Sub

    Private Sub CB8_DropDownClosed(sender As Object, e As EventArgs) Handles CB8.DropDownClosed
        GetMaxFontValues()
    End Sub

    Private Sub CB9_DropDownClosed(sender As Object, e As EventArgs) Handles CB9.DropDownClosed
        GetMaxFontValues()
    End Sub

    Private Sub CB10_DropDownClosed(sender As Object, e As EventArgs) Handles CB10.DropDownClosed
        GetMaxFontValues()
    End Sub

    ''' <summary>
    ''' Unlike CB4 to CB10, CB11 also checks that Fonts is the chosen part before recomputing.
    ''' </summary>
    Private Sub CB11_DropDownClosed(sender As Object, e As EventArgs) Handles CB11.DropDownClosed
        Select Case CB_Define.SelectedIndex
            Case 5
                GetMaxFontValues()
        End Select
    End Sub
End Class
