Imports System.IO
Imports System.Linq

Public Class FileTests

    Private Const ReadTitle As String = "CHOOSE PARAMETER FILE TO READ FROM"
    Private Const WriteTitle As String = "CHOOSE PARAMETER FILE OR CREATE FILE TO WRITE TO"

    ' 41 values, a separator line and 32 pairs of table values.
    Private Function ParameterLines() As String()
        Dim lines As New List(Of String)
        For n As Integer = 0 To 40
            ' Value n is n·1.5, so after a read RecData(1) is 1.5 and RecData(40) is 60.
            lines.Add((n * 1.5).ToString())
        Next n
        lines.Add("Linear Table")
        For x As Integer = 0 To 31
            lines.Add((x + 1).ToString())
            lines.Add(((x + 1) * 100).ToString())
        Next x
        Return lines.ToArray()
    End Function

    <Fact>
    Public Sub ReadFileLoadsValuesAndRefusesOtherTypes()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "lpu-read")).FullName
        Dim good As String = Path.Combine(dir, "params.txt")
        Dim wrong As String = Path.Combine(dir, "params.dat")
        File.WriteAllLines(good, ParameterLines())
        ' This file has as many lines as a good one but a .dat name; RecData(40) staying at 60
        ' after it is chosen shows it was not loaded.
        File.WriteAllLines(wrong, ParameterLines().Select(Function(l) "7").ToArray())
        Dim f As New Form1()
        f.Show()
        RecData(40) = 0
        ' SaveCount is zeroed so the 50 checked afterwards comes from this read alone.
        SaveCount = 0
        ' Button2's click shows the file dialog and blocks; WithDialog types the path into it from
        ' another thread and answers the message box that follows.
        Ui.WithDialog(ReadTitle, good, AddressOf f.Button2.PerformClick)
        Assert.Equal(60, RecData(40))
        Assert.Equal(1.5, RecData(1))
        Assert.Equal(32, LinearTable(31, 1))
        Assert.Equal(3200, LinearTable(31, 2))
        Assert.Equal(50, SaveCount)

        Ui.WithDialog(ReadTitle, wrong, AddressOf f.Button2.PerformClick)
        Assert.Equal(60, RecData(40))
        f.Close()
    End Sub

    <Fact>
    Public Sub WriteFileWritesTheSameLayout()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "lpu-write")).FullName
        Dim target As String = Path.Combine(dir, "out" & Now.Ticks & ".txt")
        Dim lines() As String = ParameterLines()
        ' These are the same values the read test loads, so the written file must reproduce
        ' ParameterLines.
        For n As Integer = 0 To 40
            RecData(n) = Double.Parse(lines(n))
        Next n
        For x As Integer = 0 To 31
            LinearTable(x, 1) = x + 1
            LinearTable(x, 2) = (x + 1) * 100
        Next x
        Dim f As New Form1()
        f.Show()
        Ui.WithDialog(WriteTitle, target, AddressOf f.Button3.PerformClick)
        f.Close()
        ' Lines are trimmed before comparing, so padding around written values is allowed;
        ' everything else must match line for line.
        Dim written() As String = File.ReadAllLines(target).Select(Function(l) l.Trim()).ToArray()
        Assert.Equal(lines, written)
    End Sub

End Class
