''' <summary>
''' Tests Main.Main and the F_EncryptLine/F_DecryptLine pair against SConfig2 files in the test
''' output directory. The files on disk are shared by the tests, so each one writes SConfig2.txt
''' before it calls Main. The tests check that only line index 22 changes, that the prior content is
''' kept in SConfig2.txt.sv, and that a failing run leaves both files holding its input.
''' </summary>
Public Class MainTests
    <Fact>
    Public Sub ResetsTheEncodedPositionLineAndKeepsABackup()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim sample As String() = IO.File.ReadAllLines(IO.Path.Combine(dir, "SConfig2.sample.txt"))
        ' Overwriting resets any SConfig2.txt left behind by an earlier test.
        IO.File.Copy(IO.Path.Combine(dir, "SConfig2.sample.txt"), IO.Path.Combine(dir, "SConfig2.txt"), True)

        Main.Main()

        Assert.Equal(sample, IO.File.ReadAllLines(IO.Path.Combine(dir, "SConfig2.txt.sv")))
        Dim written As String() = IO.File.ReadAllLines(IO.Path.Combine(dir, "SConfig2.txt"))
        Assert.Equal(sample.Length, written.Length)
        For i As Integer = 0 To sample.Length - 1
            ' Line index 22 is the only line Main may change.
            If i <> 22 Then Assert.Equal(sample(i), written(i))
        Next
        ' The surrounding quotes are stripped before the line is decoded.
        Assert.Equal("1,12,34,abc", Main.F_DecryptLine(written(22).Trim(""""c)))
    End Sub

    <Fact>
    Public Sub AFailedRunLeavesTheOriginalAndItsBackupIntact()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim bad As String() = IO.File.ReadAllLines(IO.Path.Combine(dir, "SConfig2.sample.txt"))
        bad(22) = """" & Main.F_EncryptLine("1,2") & """"
        IO.File.WriteAllLines(IO.Path.Combine(dir, "SConfig2.txt"), bad)

        Assert.ThrowsAny(Of Exception)(Sub() Main.Main())
        ' A repeated failing run must not change either file.
        Assert.ThrowsAny(Of Exception)(Sub() Main.Main())

        Assert.Equal(bad, IO.File.ReadAllLines(IO.Path.Combine(dir, "SConfig2.txt")))
        Assert.Equal(bad, IO.File.ReadAllLines(IO.Path.Combine(dir, "SConfig2.txt.sv")))
    End Sub

    <Fact>
    Public Sub EncodesFiveDigitsACharacter()
        ' A one-character input encodes to five digits.
        Assert.Equal("32817", Main.F_EncryptLine("1"))
        Assert.Equal("棚,A", Main.F_DecryptLine(Main.F_EncryptLine("棚,A")))
    End Sub
End Class
