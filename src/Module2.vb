' Holds lookup tables shared with the rest of the program, and two routines that move the
' parameter set between memory and a plain text file. The tables are combo-box labels, per-setting
' label indexes, flume and weir data, and flow-rate unit names. ProgramToFile writes 41 RecData
' values, then one separator line, then 32 pairs of LinearTable values, one value per line, 106
' lines in all. FileToProgram reads the same lines back in the same order, so the two loops must
' always change together. Both routines reuse the module-level fields FileName, FileNameW, i and
' x, and each one catches any exception, shows its message and closes its own file number.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary


Module Module2


    Public fileinfo As FileStream
    Public ReadWriter As New BinaryFormatter
    ''' <summary>
    ''' Both dialogs are created once and reused on every call; their filter, title and start folder
    ''' are set again each time a routine runs.
    ''' </summary>
    Public FileChooser As New OpenFileDialog
    Public FileChooserS As New SaveFileDialog


    '****************Variables to Save ****************************
    Public parmdata(20), FileData(110, 2) As String   'This will have the data to save in a file

    'This will have Combo Box information to save in a file
    Public Datainfo(,) As String = {{"Units", "1"}, {"Volume Units", "10"}, {"Output Function", "5"},
        {"Volume Tank Type", "28 "}, {"Flow Type", "25 "}, {"Flume Type", "38"}, {"Weir Type", "33"},
        {"Equation", "40"}, {"Flow Rate", "15"}, {"Pulses", "0"}, {"Sensitivity", "0"},
        {"Gain Control", "44"}, {"Temp. Comp.", "0"}, {"Response Time", "19"}, {"Fail Safe", "22"},
        {"Reset", "0"}, {"Multiplier", "0"}, {"Offset", "0"}, {"Blanking", "100"},
        {"Max Distance", "100"}, {"Low Dist.Sim.", "100"}, {"High Dist.Sim.", "100"},
        {"Min mA Value", "0"}, {"Max mA Value", "0"}, {"Min mA Trim", "0"}, {"Max mA Trim", "0"},
        {"Fail Safe Delay", "0"}, {"Sim.Cycle Time", "0"}, {"Soft Version", "0"},
        {"Min Distance", "100"}, {"Min mA Setpoint", "0"}, {"Max mA Setpoint", "0"},
        {"Totalization", "0"}, {"Totalization Non R.", "0"}, {"Parm4", "0"}, {"Parm5", "0"},
        {"Parm6", "0"}, {"Parm7", "0"}, {"Parm8", "0 "}, {"Parm9", "0 "}, {"Parm10", "0 "},
        {"  ", "0 "}}

    'This will have the Data for the combo boxes
    Public DataCBinfo(,) As String = {{"  "}, {"Feet"}, {"Inches"}, {"Meters"}, {"Millimeters"},
        {"Distance"}, {"Level"}, {"Volume"}, {"Flow"}, {"L.Table"},
        {"ft³"}, {"M.Gallons"}, {"Gallons"}, {"M³"}, {"Liters"},
        {"Second"}, {"Minute"}, {"Hour"}, {"Day"},
        {"Standard"}, {"Fast"}, {"Immediate"},
        {"Hold"}, {"22mA"}, {"3.75mA"},
        {"Flume"}, {"Weir"}, {"Equation"},
        {"SCTWHB"}, {"SCTWCB"}, {"SRT"}, {"LCT"}, {"ST"},
        {"Pipe"}, {"Rect.w/C"}, {"Rect."}, {"Trap."}, {"V Notch"},
        {"Parshall"}, {"CutThroat"},
        {"Q=KHⁿ"}, {"Q=KLHⁿ"}, {"Q=K[L-XH]Hⁿ"}, {"Q=k[H/D]ⁿ¹Dⁿ²"},
        {"Manual"}, {"AutoSense"}, {"Hard"}, {"Soft"},
        {"Tank Length"}, {"Tank Diameter"}, {"Radius of Hemi."},
        {"Tank Length"}, {"Tank Diameter"}, {"Cone Diameter"}, {"Cone Height"},
        {"Tank Length"}, {"Tank Width"},
        {""}, {""}, {""}, {""}, {""}, {""}, {""}, {""},
        {"  "}}

    '7 Flume Maximum flows**************
    Public Max_Flow(,) As Double = {{186.9, 35431}, {6.4, 6593}, {8.69, 4680}, {3.33, 1838},
        {3.33, 1838}, {3.367, 1859}, {4.33, 2391}}

    ''' <summary>
    ''' Twenty-one rows of five values each, so any index into it must keep the row in 0 to 20 and
    ''' the column in 0 to 4.
    ''' </summary>
    Public Parshall(,) As Double = {{0.083, 0.338, 1.55, 60.36, 0.0254},
        {0.166, 0.676, 1.55, 120.7, 0.0508},
        {0.25, 0.992, 1.547, 176.5, 0.0762},
        {0.5, 2.06, 1.58, 381.2, 0.152},
        {0.75, 3.07, 1.53, 535.4, 0.229},
        {1, 4, 1.522, 690.9, 0.305},
        {2, 8, 1.55, 1056, 0.61},
        {3, 12, 1.566, 1428, 0.914},
        {4, 16, 1.578, 2184, 1.22},
        {5, 20, 1.587, 2952, 1.52},
        {6, 24, 1.595, 3732, 1.83},
        {7, 28, 1.607, 4521, 2.1336},
        {8, 32, 1.61, 6115, 2.44},
        {10, 39.4, 1.6, 7463, 3.05},
        {12, 46.7, 1.6, 8860, 3.66},
        {15, 57.8, 1.6, 10957, 4.57},
        {20, 76.2, 1.6, 14452, 6.1},
        {25, 94.7, 1.6, 17947, 7.62},
        {30, 113.1, 1.6, 21442, 9.14},
        {40, 150, 1.6, 28431, 12.19},
        {50, 186.9, 1.6, 35431, 15.24}}

    'Cut Throat flume Data
    Public CutThroat(,) As Double = {{9, 1, 3.5, 1.025, 1.56, 2138, 2.74, 0.305},
        {9, 2, 3.5, 1.025, 1.56, 2138, 2.74, 0.61},
        {9, 4, 3.5, 1.025, 1.56, 2138, 2.74, 1.22},
        {9, 6, 3.5, 1.025, 1.56, 2138, 2.74, 1.83},
        {4.5, 0.25, 3.98, 1.025, 1.72, 2940, 1.37, 0.076},
        {4.5, 0.5, 3.98, 1.025, 1.72, 2940, 1.37, 0.152},
        {4.5, 1, 3.98, 1.025, 1.72, 2940, 1.37, 0.305},
        {4.5, 2, 3.98, 1.025, 1.72, 2940, 1.37, 0.61},
        {3, 0.167, 4.5, 1.025, 1.84, 3833, 0.914, 0.051},
        {3, 0.333, 4.5, 1.025, 1.84, 3833, 0.914, 0.102},
        {3, 0.667, 4.5, 1.025, 1.84, 3833, 0.914, 0.203},
        {3, 1.333, 4.5, 1.025, 1.84, 3833, 0.914, 0.406},
        {1.5, 0.083, 6.4, 1.025, 2, 6593, 0.457, 0.025},
        {1.5, 0.167, 6.4, 1.025, 2, 6593, 0.457, 0.051},
        {1.5, 0.333, 6.4, 1.025, 2, 6593, 0.457, 0.102},
        {1.5, 0.667, 6.4, 1.025, 2, 6593, 0.457, 0.203}}

    ' V Notch Weir Data
    Public VNotch(,) As Double = {{22.5, 0.497, 2.5, 274.4},
        {30, 0.676, 2.5, 373.2},
        {45, 1.035, 2.5, 571.4},
        {60, 1.443, 2.5, 796.7},
        {90, 2.5, 2.5, 1380},
        {120, 4.33, 2.5, 2391}}

    ''' <summary>
    ''' Rows follow the same order as the volume labels ft³, M.Gallons, Gallons, M³ and Liters in
    ''' DataCBinfo, and columns follow Second, Minute, Hour and Day, so a row and a column picked
    ''' from those lists select the matching rate name.
    ''' </summary>
    Public MeasureRate(,) As String = {{"CFS", "CFM", "CFH", "CFD"},
        {"MGS", "MGM", "MGH", "MGD"},
        {"GPS", "GPM", "GPH", "GPD"},
        {"M³S", "M³M", "M³H", "M³D"},
        {"L/S", "L/M", "L/H", "L/D"}}

    ''' <summary>
    ''' i and x live at module level rather than inside the routines, so both routines overwrite the
    ''' same variables; i only ever holds the length of the chosen path.
    ''' </summary>
    Private result, i, NumberBytesRead As Integer
    Public FileName, FileNameW As String
    Public FileHandle As Integer
    ''' <summary>
    ''' Receives the separator line during a read; its text is never used afterwards.
    ''' </summary>
    Private Temp As String
    Private x As Integer

    Sub FileToProgram()
        Try

            ' ************************ Read Data from File *****************


            FileChooser.InitialDirectory = Application.StartupPath + "\bin"
            ' The dialog lists only names ending in .TXT, but the extension is checked again after
            ' the user picks a file.
            FileChooser.Filter = "text files (*.txt)|*.TXT"
            FileChooser.FilterIndex = 2
            FileChooser.RestoreDirectory = True

            FileChooser.Title = "CHOOSE PARAMETER FILE TO READ FROM"


            ' Display the Filechooser control. 

            If FileChooser.ShowDialog = DialogResult.Cancel Then Exit Sub

            FileName = FileChooser.FileName
            ' The last three characters of the full path are taken as the extension; for
            ' C:\data\set.txt, i is 15 and Substring(12, 3) gives txt.
            i = FileName.Length  'Get File Name Length
            FileNameW = FileName.Substring(i - 3, 3)

            '  this is to ensure that you're opening a txt file to save data
            If FileNameW = "txt" OrElse FileNameW = "TXT" Then
                'Good to read data
            Else
                ' The comparison is case-sensitive, so only txt and TXT pass; a name ending in
                ' .Txt is rejected here before any file is opened.
                MessageBox.Show("Wrong File Type", "Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' File number 1 is used for reading and 2 for writing, so each catch block closes only
            ' its own number.
            FileOpen(1, FileName, OpenMode.Input)


            ' Each of the first 41 lines must hold a number. Double.Parse uses the current culture
            ' and throws on a blank or text line, which jumps to the catch with the earlier
            ' RecData entries already overwritten.
            For n As Integer = 0 To 40
                RecData(n) = Double.Parse(LineInput(1))
                RecDataCheck(n) = 1
            Next n

            ' The line written as Linear Table is read and thrown away, so any text on that line
            ' is accepted.
            Temp = LineInput(1)                     'read in blank Line

            ' x runs from 0 to 31 for 32 rows, and column 1 is read before column 2 in each row,
            ' matching the write order; column 0 is neither read nor written.
            For x = 0 To 31
                LinearTable(x, 1) = Double.Parse(LineInput(1))
                LinearTable(x, 2) = Double.Parse(LineInput(1))
            Next x


            FileClose(1)

            MessageBox.Show("Parameters Read", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

            ' These two fields are set only after the whole file has parsed without error, so a
            ' failed read leaves them unchanged.
            SaveCount = 50
            UpdatePanel = 10

        Catch ex As Exception
            ' Reached on a parse error, on a file too short for all 106 lines, or on an open
            ' failure; values assigned before the failure stay in place.
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
            FileClose(1)
            Exit Sub
        End Try


    End Sub
    ''' <summary>
    ''' Opens the save dialog in the startup folder itself, not its bin subfolder, and writes
    ''' exactly the layout FileToProgram expects.
    ''' </summary>
    Sub ProgramToFile()
        Try
            ' ************************ Write Changed Data to File *****************


            FileChooserS.InitialDirectory = Application.StartupPath
            FileChooserS.Filter = "text files (*.txt)|*.TXT"
            FileChooserS.FilterIndex = 2
            FileChooserS.RestoreDirectory = True

            FileChooserS.Title = "CHOOSE PARAMETER FILE OR CREATE FILE TO WRITE TO"


            ' Display the Filechooser control. 

            If FileChooserS.ShowDialog = DialogResult.Cancel Then Exit Sub

            FileName = FileChooserS.FileName
            i = FileName.Length  'Get File Name Length
            FileNameW = FileName.Substring(i - 3, 3)

            '  this is to ensure that you're opening a txt file to save data
            If FileNameW = "txt" OrElse FileNameW = "TXT" Then
                'Good to read data
            Else
                MessageBox.Show("Wrong File Type", "Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' OpenMode.Output creates the file, or empties an existing one before anything is
            ' written.
            FileOpen(2, FileName, OpenMode.Output)


            For n As Integer = 0 To 40
                ' PrintLine ends each value with a line break, giving one value per line as the
                ' reader expects.
                PrintLine(2, RecData(n))
            Next n

            PrintLine(2, "Linear Table")   'This is to create a break in the reading from the file

            ' Same row and column order as the read loop, column 1 then column 2 for each of the
            ' 32 rows.
            For x = 0 To 31
                PrintLine(2, LinearTable(x, 1))
                PrintLine(2, LinearTable(x, 2))
            Next x


            FileClose(2)

            MessageBox.Show("Parameters Written", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
            FileClose(2)
            Exit Sub
        End Try


    End Sub
End Module
