Imports System.IO

Module Module1

    Sub Main()
        Dim data As New json
        ' Line breaks are removed before the text is handed to the reader.
        data.Text = File.ReadAllText("C:\installer.json").Replace(vbCr, "").Replace(vbLf, "")
        Dim path() As String = {"0", "devices", "0"}
        Dim device As json_value = data.Value(path, True)

        Console.WriteLine(data.Count().ToString())
        End
    End Sub


End Module
