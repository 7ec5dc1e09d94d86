Imports System.Net
Imports System.Xml.Linq
Imports MySqlConnector

''' <summary>
''' Reaches the servers that ./start.sh starts: "main" on 8080 (and "a", "b" for the sync), each
''' with its database autoprov_NAME.
''' </summary>
Public Module Server

    ''' <summary>
    ''' Walks up from the test binaries to the first folder holding start.sh and returns its
    ''' run/NAME folder. With no such folder, the loop ends in an exception once a parent is
    ''' Nothing.
    ''' </summary>
    Public Function Site(ByVal name As String) As String
        Dim dir As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until IO.File.Exists(IO.Path.Combine(dir.FullName, "start.sh"))
            dir = dir.Parent
        Loop
        Return IO.Path.Combine(dir.FullName, "run", name)
    End Function

    Public Sub Exec(ByVal name As String, ByVal sql As String, ByVal ParamArray values As Object())
        Using c As New MySqlConnection("Server=127.0.0.1;User ID=autoprov;Password=autoprov;Database=autoprov_" & name)
            c.Open()
            Dim cmd As New MySqlCommand(sql, c)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Query(ByVal name As String, ByVal sql As String) As String
        Using c As New MySqlConnection("Server=127.0.0.1;User ID=autoprov;Password=autoprov;Database=autoprov_" & name)
            c.Open()
            ' Returns the first column of the first row as text; with no row, or a NULL, it
            ' returns an empty string.
            Return Convert.ToString(New MySqlCommand(sql, c).ExecuteScalar())
        End Using
    End Function

    ''' <summary>Restarts the application (it reloads what it reads at start) and waits for it.</summary>
    Public Sub Restart(ByVal name As String, ByVal port As Integer)
        ' Touching web.config makes ASP.NET restart the application. The sleep lets the restart
        ' begin, and the fetch then waits until the new application answers.
        IO.File.SetLastWriteTime(IO.Path.Combine(Site(name), "web.config"), Now)
        Threading.Thread.Sleep(2000)
        Fetch(port, "services.aspx?aes_sample")
    End Sub

    Public Function Fetch(ByVal port As Integer, ByVal path As String) As Byte()
        Using wc As New WebClient
            Return wc.DownloadData(String.Format("http://127.0.0.1:{0}/{1}", port, path))
        End Using
    End Function

    ''' <summary>Sends a phone request with its Data encrypted, as a phone does, and reads the answer.</summary>
    Public Function Phone(ByVal requ As Integer, ByVal data As String, Optional ByVal plain As Boolean = False) As XElement
        ' The encrypted data is escaped so it travels as one query value.
        Dim enc = Uri.EscapeDataString(AutoprovLibs.v2017.Cloud.AESCrypto.Encryption.String2String(data))
        Dim bytes = Fetch(8080, String.Format("services.aspx?requ={0}&Data={1}{2}", requ, enc, If(plain, "&do_not_encrypt_response", "")))
        Dim xml = If(plain, Text.Encoding.UTF8.GetString(bytes), AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.Bytes2String(bytes))
        Return XElement.Parse(xml)
    End Function

    Public Function Codes(ByVal answer As XElement) As String()
        ' Collects the Message of each Exception in answer order; an answer without exceptions
        ' gives an empty array.
        Return answer.Element("Exceptions").Elements("Exception").Select(Function(e) e.Element("Message").Value).ToArray()
    End Function

    Public Function License(ByVal answer As XElement, ByVal field As String) As String
        Return answer.Element("LicenseData").Element(field).Value
    End Function

End Module
