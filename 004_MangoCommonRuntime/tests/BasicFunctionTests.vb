Imports System.IO
Imports Xunit

Public Class BasicFunctionTests
    <Fact>
    Public Sub EncryptThenDecrypt()
        Dim Secret As String = BasicFunction.Encrypt("芒果 Mango 1.0", "12345678")
        ' The ciphertext is uppercase hex in whole 16-character blocks, and Decrypt with the same
        ' key gives back the text, Chinese characters included.
        Assert.Matches("^([0-9A-F]{16})+$", Secret)
        Assert.Equal("芒果 Mango 1.0", BasicFunction.Decrypt(Secret, "12345678"))
        ' Input that is not hex decrypts to an empty string instead of throwing.
        Assert.Equal("", BasicFunction.Decrypt("not hex!", "12345678"))
    End Sub

    <Fact>
    Public Sub StringToUnicodeEncodesEachByte()
        ' Each UTF-8 byte is percent-escaped, ASCII included: 你 becomes %E4%BD%A0 and a becomes
        ' %61.
        Assert.Equal("%E4%BD%A0%61", BasicFunction.StringToUnicode("你a"))
        Assert.Equal("", BasicFunction.StringToUnicode(""))
    End Sub
End Class

Public Class FileOperationTests
    <Fact>
    Public Sub RuntimeFileCheckListsMissingFiles()
        Dim App As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()) & "/"
        Directory.CreateDirectory(App)
        File.WriteAllText(App & "present.dll", "")
        Dim Index As String = App & "index.txt", Missing As String = App & "missing.txt"
        ' Index lines split on ----, and the /// line is not checked as a file; $NETPATH expands
        ' to the given server base and $APPPATH to the application folder.
        File.WriteAllText(Index, "/// runtime files" & vbCrLf & "present.dll----$NETPATH/present.dll----$APPPATH" & vbCrLf & "gone.dll----$NETPATH/gone.dll----$APPPATH" & vbCrLf)

        ' One absent file makes the check return False and writes its expanded line to the missing
        ' list.
        Assert.False(FileOperation.RuntimeFileCheck(Index, Missing, "http://files", App))
        Assert.Equal("gone.dll----http://files/gone.dll----" & App & Environment.NewLine, File.ReadAllText(Missing))

        File.WriteAllText(App & "gone.dll", "")
        ' Once every listed file exists, the check returns True and deletes the old missing list;
        ' an absent index file throws.
        Assert.True(FileOperation.RuntimeFileCheck(Index, Missing, "http://files", App))
        Assert.False(File.Exists(Missing))
        Assert.ThrowsAny(Of Exception)(Function() FileOperation.RuntimeFileCheck(App & "none.txt", Missing, "", App))
        Directory.Delete(App, True)
    End Sub
End Class

Public Class XmlOperationTests
    <Fact>
    Public Sub GetAndSaveElements()
        Dim XmlPath As String = Path.GetTempFileName()
        File.WriteAllText(XmlPath, "<Config><Server><Host>old</Host></Server></Config>")
        Dim Xml As New XmlOperation(XmlPath)
        Assert.Equal("old", Xml.GetElement("Server", "Host"))
        ' An absent element reads as $, and SaveElement does not create it and returns False.
        Assert.Equal("$", Xml.GetElement("Server", "Port"))

        Assert.True(Xml.SaveElement("Server", "Host", "新"))
        Assert.False(Xml.SaveElement("Server", "Port", "80"))
        ' A fresh instance shows that the saved value reached the file.
        Assert.Equal("新", New XmlOperation(XmlPath).GetElement("Server", "Host"))
        File.Delete(XmlPath)
    End Sub
End Class
