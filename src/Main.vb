''' <summary>
''' Rewrites the config file in place. It first copies the file to a ".sv" backup, then reads the
''' backup field by field and writes each field back into the original. The 23rd field is decoded
''' with F_DecryptLine, its first comma-separated item is forced to "1", and it is re-encoded with
''' F_EncryptLine. The two coding functions are inverses that map each character to a five-digit
''' number and back. If the backup copy fails, a message is shown; any later failure restores the
''' backup and rethrows.
''' </summary>
Module Main
    Const cst_Config As String = "SConfig2.txt"
    Const cst_ButtonCnt As Short = 20

    Dim str_Temp As String
    Dim str_Temp2 As String
    Dim str_Temp_Array() As String

    Public Sub Main()
        On Error GoTo ERR

        Dim nd As Integer

        ' The backup has to exist before file 2 is opened for Output, because that open truncates
        ' the original.
        IO.File.Copy(AppDomain.CurrentDomain.BaseDirectory & "\" & cst_Config, AppDomain.CurrentDomain.BaseDirectory & "\" & cst_Config & ".sv", True)
        ' From here, an error puts the original back from the backup and still stops the program.
        On Error GoTo RESTORE

        FileOpen(1, AppDomain.CurrentDomain.BaseDirectory & "\" & cst_Config & ".sv", OpenMode.Input)
        FileOpen(2, AppDomain.CurrentDomain.BaseDirectory & "\" & cst_Config, OpenMode.Output)

        Input(1, str_Temp)
        WriteLine(2, str_Temp)

        ''■前後ディパーを除く

        For nd = 0 To cst_ButtonCnt - 1
            Input(1, str_Temp)
            WriteLine(2, str_Temp)
        Next nd
        Input(1, str_Temp)
        WriteLine(2, str_Temp)

        ' The encoded line is the 23rd read (1 + 20 + 1 before it).
        Input(1, str_Temp)
        str_Temp2 = F_DecryptLine(str_Temp)

        ''■配列分割

        str_Temp_Array = Split(str_Temp2, ",")
        ' Items 1 and 2 pass through CShort, so a non-numeric or out-of-range value, or fewer than
        ' four items, raises and restores. Items after index 3 are dropped. For example, "0,5,7,A"
        ' becomes "1,5,7,A".
        str_Temp = "1," & CShort(str_Temp_Array(1)) & "," & CShort(str_Temp_Array(2)) & "," & str_Temp_Array(3)
        WriteLine(2, F_EncryptLine(str_Temp))

        Input(1, str_Temp)
        WriteLine(2, str_Temp)

        Input(1, str_Temp)
        WriteLine(2, str_Temp)

        Input(1, str_Temp)
        WriteLine(2, str_Temp)

        ' Only the 26 fields read above are written back; anything after them in the backup is not
        ' carried over.
        FileClose(1)
        FileClose(2)

        Exit Sub

ERR:
        MsgBox("電子棚の設定ファイルSConfig2.txtの存在するディレクトリ上で処理を実行して下さい。")

        Exit Sub

RESTORE:
        Dim ex As Exception = Err.GetException()
        FileClose(1, 2)
        IO.File.Copy(AppDomain.CurrentDomain.BaseDirectory & "\" & cst_Config & ".sv", AppDomain.CurrentDomain.BaseDirectory & "\" & cst_Config, True)
        Throw ex

    End Sub

    Public Function F_EncryptLine(ByRef str_Line As String) As String
        Dim ch As Short
        Dim chWork As Integer = 0
        Dim ReturnString As String = ""
        Dim sub_String As String

        For ch = 1 To Len(str_Line) Step 1
            sub_String = Mid(str_Line, ch, 1)

            chWork = AscW(sub_String)

            ' Adding 32768 puts every code in 32768..98303, so Format "00000" always gives exactly
            ' five digits. For example, "1" (49) becomes "32817".
            chWork = chWork + 32768

            If chWork < 1537 Then
                chWork = chWork + 65536
            End If

            ReturnString = ReturnString & Format(chWork, "00000")
        Next

        Return ReturnString
    End Function

    Public Function F_DecryptLine(ByRef str_Line As String) As String

        Dim ch As Short
        Dim chWork As Integer = 0
        Dim ReturnString As String = ""
        Dim sub_String As String

        For ch = 1 To Len(str_Line) Step 5
            ' Assigning the slice to an Integer converts it as a number, so a chunk with
            ' non-digits raises an error, and a short trailing chunk is converted as it stands.
            chWork = Mid(str_Line, ch, 5)

            ' This removes the encoder's offset: "32817" gives 49, which is the character "1".
            chWork = chWork - 32768

            If chWork >= 65536 Then
                chWork = chWork - 65536
            End If

            sub_String = ChrW(chWork)

            ReturnString = ReturnString & sub_String
        Next

        Return ReturnString
    End Function

End Module
