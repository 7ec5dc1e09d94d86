Imports System.Reflection
Imports System.Web
Imports MySqlConnector

Namespace HelpersObnorelPublic

    Public Class Common
        ''' <summary>
        ''' Ordinal comparison that ignores case. Two Nothing values are equal, but Nothing and ""
        ''' are not.
        ''' </summary>
        Public Shared Function StringsEqual(ByVal a As String, ByVal b As String) As Boolean
            Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Public Class Data

        ''' <summary>Fills T's properties from "a=b&amp;c=d", names matched without case; unknown keys and values that do not convert are ignored.</summary>
        Public Shared Function QueryStringToObject(Of T As New)(ByVal query As String) As T
            Dim obj As New T
            ' A leading "?" is dropped and Nothing is treated as "". For "?Type=2&x", Type is set
            ' from "2" and "x" is skipped.
            For Each pair As String In Split(If(query, "").TrimStart("?"c), "&")
                Dim i As Integer = pair.IndexOf("="c)
                ' A pair with no "=" (i = -1) or with an empty name (i = 0) is skipped.
                If i < 1 Then Continue For
                Dim prop As PropertyInfo = GetType(T).GetProperty(HttpUtility.UrlDecode(pair.Substring(0, i)), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                ' The name and value are URL-decoded separately, so an encoded "=" inside a value
                ' survives. A key that appears twice is set twice, and the last one wins.
                If prop IsNot Nothing Then SetValue(obj, prop, HttpUtility.UrlDecode(pair.Substring(i + 1)))
            Next
            Return obj
        End Function

        Private Shared Sub SetValue(ByVal obj As Object, ByVal prop As PropertyInfo, ByVal value As Object)
            ' Nothing, DBNull and read-only properties leave the property at its initializer
            ' value.
            If value Is Nothing OrElse IsDBNull(value) OrElse Not prop.CanWrite Then Return
            ' For a Nullable(Of Integer) property the value is converted to Integer.
            Dim type As Type = If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            Try
                If type.IsEnum Then
                    ' Accepts either the name or the number, without case: "registered" and "0"
                    ' both give Registered.
                    prop.SetValue(obj, [Enum].Parse(type, CStr(value), True))
                Else
                    ' Convert.ChangeType reads strings with the current culture, so dates and
                    ' decimals depend on the server's locale. A conversion that fails leaves the
                    ' property unchanged.
                    prop.SetValue(obj, Convert.ChangeType(value, type))
                End If
            Catch ex As System.Exception
            End Try
        End Sub

        ''' <summary>One T per row, its properties filled from the columns of the same name.</summary>
        Public Shared Function DataTableToList(Of T As New)(ByVal dt As DataTable) As List(Of T)
            ' An empty table gives an empty list, never Nothing.
            Dim result As New List(Of T)
            For Each dr As DataRow In dt.Rows
                Dim obj As New T
                For Each col As DataColumn In dt.Columns
                    ' Columns with no matching property are ignored. Properties with no matching
                    ' column keep their defaults.
                    Dim prop As PropertyInfo = GetType(T).GetProperty(col.ColumnName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                    If prop IsNot Nothing Then SetValue(obj, prop, dr(col))
                Next
                result.Add(obj)
            Next
            Return result
        End Function

        Public Shared Function GenericToXML(Of T)(ByVal obj As T, ByVal rootName As String) As System.Xml.XmlDocument
            Dim doc As New System.Xml.XmlDocument
            Using ms As New IO.MemoryStream
                ' The root element takes rootName instead of the type's name, and XMLtoGeneric
                ' expects that same name when reading back.
                Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(T), New System.Xml.Serialization.XmlRootAttribute(rootName))
                serializer.Serialize(ms, obj)
                ms.Position = 0
                ' The position is reset so Load reads the serialized text from its start.
                doc.Load(ms)
            End Using
            Return doc
        End Function

        ''' <summary>Nothing when the text is empty or not a T under that root.</summary>
        Public Shared Function XMLtoGeneric(Of T)(ByVal xmlText As String, ByVal rootName As String, ByVal ex As System.Exception) As T
            ' Empty or Nothing text returns the default of T: Nothing for classes, 0 for numbers.
            If String.IsNullOrEmpty(xmlText) Then Return Nothing
            Try
                Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(T), New System.Xml.Serialization.XmlRootAttribute(rootName))
                Using sr As New IO.StringReader(xmlText)
                    Return CType(serializer.Deserialize(sr), T)
                End Using
            Catch e As System.Exception
                ' A wrong root name or malformed XML also ends here with the default of T.
                Return Nothing
            End Try
        End Function

        ''' <summary>The object as XML, AES-encrypted with a key made from saltKey when encrypt is True.</summary>
        Public Shared Function SerializeObject(ByVal obj As Object, ByVal encrypt As Boolean, ByVal saltKey As String) As Byte()
            Dim bytes As Byte()
            Using ms As New IO.MemoryStream
                ' Uses the object's runtime type and its default root name. DeserializeObject must
                ' be called with that same type.
                Dim serializer As New System.Xml.Serialization.XmlSerializer(obj.GetType())
                serializer.Serialize(ms, obj)
                bytes = ms.ToArray()
            End Using
            If Not encrypt Then Return bytes
            Using aes = CreateAes(saltKey)
                ' The result is ciphertext that only DeserializeObject with the same saltKey and
                ' encrypted True turns back into the object.
                Return aes.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length)
            End Using
        End Function

        ''' <summary>Nothing when the bytes do not decode with the salt key.</summary>
        Public Shared Function DeserializeObject(Of T)(ByVal bytes As Byte(), ByVal encrypted As Boolean, ByVal saltKey As String) As T
            Try
                If encrypted Then
                    Using aes = CreateAes(saltKey)
                        ' A wrong key or damaged bytes make decryption throw. The catch below
                        ' returns Nothing, the same as for XML that does not fit T.
                        bytes = aes.CreateDecryptor().TransformFinalBlock(bytes, 0, bytes.Length)
                    End Using
                End If
                Using ms As New IO.MemoryStream(bytes)
                    Return CType(New System.Xml.Serialization.XmlSerializer(GetType(T)).Deserialize(ms), T)
                End Using
            Catch ex As System.Exception
                Return Nothing
            End Try
        End Function

        Private Shared Function CreateAes(ByVal saltKey As String) As System.Security.Cryptography.Aes
            Dim aes = System.Security.Cryptography.Aes.Create()
            Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                ' SHA-256 of the UTF-8 salt key gives a 32-byte key, so AES-256. Nothing is hashed
                ' as "".
                aes.Key = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(If(saltKey, "")))
            End Using
            ' The IV is the first 16 bytes of the key, so both sides need only the shared saltKey.
            aes.IV = aes.Key.Take(16).ToArray()
            Return aes
        End Function
    End Class

    Public Class XML
        Public Class Converts
            Public Shared Function XmlDocToBytes(ByVal doc As System.Xml.XmlDocument) As Byte()
                Using ms As New IO.MemoryStream
                    ' UTF-8 without a byte-order mark, indented.
                    Using writer = System.Xml.XmlWriter.Create(ms, New System.Xml.XmlWriterSettings With {.Encoding = New Text.UTF8Encoding(False), .Indent = True})
                        doc.Save(writer)
                    End Using
                    ' The writer is disposed first, so everything is flushed into ms before it is
                    ' read.
                    Return ms.ToArray()
                End Using
            End Function
        End Class
    End Class

    Public Class InOut
        Public Shared Function StreamToByteArray(ByVal stream As IO.Stream, ByVal length As Integer) As Byte()
            Using reader As New IO.BinaryReader(stream)
                ' Reads at most length bytes; fewer come back if the stream ends first. Disposing
                ' the reader also closes the stream.
                Return reader.ReadBytes(length)
            End Using
        End Function

        Public Shared Function ByteArrayToString(ByVal bytes As Byte(), ByVal encoding As Text.Encoding) As String
            Return encoding.GetString(bytes)
        End Function

        ''' <summary>The file's text, or "" with the exception in ex.</summary>
        Public Shared Function ReadTextData(ByVal path As String, ByRef ex As System.Exception) As String
            Try
                Return IO.File.ReadAllText(path)
            Catch e As System.Exception
                ex = e
                ' The caller gets "" and the exception through ex. Callers that feed this to
                ' XMLtoGeneric get Nothing.
                Return ""
            End Try
        End Function
    End Class

    Public Class HTTP
        Public Enum ResponseType
            OctetStream
            file
        End Enum

        ''' <summary>Writes the bytes as the whole response and ends it.</summary>
        Public Shared Sub ResponseBYTE(ByVal bytes As Byte(), ByVal fileName As String, ByVal type As ResponseType, ByVal encoding As Text.Encoding)
            Dim response As HttpResponse = HttpContext.Current.Response
            ' Clears anything buffered so far, so the bytes are the whole body.
            response.Clear()
            response.ContentType = "application/octet-stream"
            If encoding IsNot Nothing Then response.ContentEncoding = encoding
            ' Only the file type asks the browser to save the bytes under fileName. OctetStream
            ' sends them without that header.
            If type = ResponseType.file Then response.AddHeader("Content-Disposition", "attachment; filename=" & fileName)
            response.AddHeader("Content-Length", bytes.Length.ToString())
            response.BinaryWrite(bytes)
            ' In ASP.NET, End stops the request, so code after a call to this method does not run.
            response.End()
        End Sub

        ''' <summary>Writes the text as the whole response and ends it.</summary>
        Public Shared Sub ResponseString(ByVal s As String)
            Dim response As HttpResponse = HttpContext.Current.Response
            response.Clear()
            response.ContentType = "text/plain"
            response.Write(s)
            response.End()
        End Sub
    End Class

    Public Class PageRights
        Public Shared Function HasRight(ByVal agent As SessionVars.SessionAgent, ByVal right As HelpersAutoprov.Enums.Rights) As Boolean
            Return agent.Rights.Contains(right)
        End Function

        ''' <summary>Without the right to show the page, answers the message alone and ends the response.</summary>
        Public Shared Function HasPageRights(ByVal agent As SessionVars.SessionAgent, ByVal show As Boolean, ByVal edit As Boolean, ByVal message As String) As Boolean
            ' Only the caller's show flag decides. The message then replaces the whole response.
            If Not show Then HTTP.ResponseString(message)
            Return show
        End Function
    End Class

    Public Class jQuery
        ''' <summary>Script of a jQuery GET of url that expects JSON; jsOnData and jsSuccess run with the answer in data.</summary>
        Public Shared Function jQueryAjax(ByVal url As String, ByVal timeoutSeconds As Integer, ByVal data As String, ByVal jsOnData As String, ByVal jsSuccess As String, ByVal jsError As String) As String
            ' Doubled braces are literal braces in String.Format. The timeout goes from seconds to
            ' milliseconds, so 30 becomes 30000. data is placed inside an object literal, so it
            ' must be "key: value" pairs.
            Return String.Format("$.ajax({{ url: '{0}', type: 'GET', dataType: 'json', cache: false, timeout: {1}, data: {{ {2} }}, success: function(data) {{ {3} {4} }}, error: function() {{ {5} }} }});", url, timeoutSeconds * 1000, data, jsOnData, jsSuccess, jsError)
        End Function
    End Class

    ''' <summary>MySQL access over the connection string "autoprov" of the configuration.</summary>
    Public Class SQL2
        Public Enum OrderBY
            _ASC
            _DESC
        End Enum

        Private Shared Function Command(ByVal connection As MySqlConnection, ByVal sql As String, ByVal parameters As Object()) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, connection)
            ' The first value binds to @p0, the second to @p1, and so on. This is why every
            ' statement in Queries names its values that way.
            For i As Integer = 0 To parameters.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, parameters(i))
            Next
            Return cmd
        End Function

        Private Shared Function Connect() As MySqlConnection
            ' Each call opens its own connection from the "autoprov" connection string. The
            ' caller's Using closes it.
            Dim connection As New MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("autoprov").ConnectionString)
            connection.Open()
            Return connection
        End Function

        ''' <summary>Runs a query whose values stand as @p0, @p1 ... for the given parameters.</summary>
        Public Shared Function GetDataTable(ByVal sql As String, ByVal ParamArray parameters As Object()) As DataTable
            Dim dt As New DataTable
            Using connection = Connect()
                Using reader = Command(connection, sql, parameters).ExecuteReader()
                    ' All rows are loaded into memory before the connection closes, so the table
                    ' stays usable afterwards.
                    dt.Load(reader)
                End Using
            End Using
            Return dt
        End Function

        ''' <summary>Runs a statement whose values stand as @p0, @p1 ...; gives the rows affected.</summary>
        Public Shared Function Execute(ByVal sql As String, ByVal ParamArray parameters As Object()) As Integer
            Using connection = Connect()
                ' The count of affected rows is what Queries compares with 1 or 0.
                Return Command(connection, sql, parameters).ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>SELECT columns FROM table [WHERE where] ORDER BY orderField, at most top rows when top is above 0.</summary>
        Public Shared Function SELECT_FROM_TABLE(ByVal table As String, ByVal columns As String, ByVal orderField As String, ByVal order As OrderBY, ByVal where As String, ByVal top As Integer) As DataTable
            Dim sql As String = String.Format("SELECT {0} FROM {1}", columns, table)
            ' An empty where or orderField leaves that clause out. No ORDER BY is added without a
            ' field, whatever order says.
            If where > "" Then sql &= " WHERE " & where
            If orderField > "" Then sql &= String.Format(" ORDER BY {0} {1}", orderField, If(order = OrderBY._DESC, "DESC", "ASC"))
            ' Only a positive top adds LIMIT, so 0 returns all rows.
            If top > 0 Then sql &= " LIMIT " & top
            Return GetDataTable(sql)
        End Function
    End Class

End Namespace
