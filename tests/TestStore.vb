Imports System.Drawing.Imaging

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: stores in temporary folders of their own, on a schema that uses each field type.
''' </summary>
Friend Module TestStore
    ''' <summary>
    ''' Fields 0 to 6: Id, Name, Born, Kind, Notes, Photo, LVColor.
    ''' </summary>
    Friend Const People As String = "<fields>" &
        "<field name=""Id"" type=""numeric"" key=""true"" listview=""true"" listviewwidth=""50""/>" &
        "<field name=""Name"" type=""alphanumeric"" minlength=""2"" maxlength=""10"" required=""true"" listview=""true"" prompt=""Full name""/>" &
        "<field name=""Born"" type=""datetime"" listview=""true""/>" &
        "<field name=""Kind"" type=""alphanumeric"" coded=""true""><codes><code>A</code><code>B</code></codes></field>" &
        "<field name=""Notes"" type=""text""/>" &
        "<field name=""Photo"" type=""image""/>" &
        "<field name=""LVColor"" type=""alphanumeric""/>" &
        "</fields>"

    Friend Function NewFolder() As String
        ' A GUID in the name gives each call a folder of its own, so tests share no files or
        ' locks.
        NewFolder = Path.Combine(Path.GetTempPath(), "xmlrecordstore-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(NewFolder)
    End Function

    ''' <summary>
    ''' Writes the schema into sFolder and names it and the data file; no Init.
    ''' </summary>
    Friend Function NewStore(sFolder As String, sSchema As String) As XmlRecordDatabase
        ' Overwrites any schema.xml already there, which lets a test reload a schema it saved.
        File.WriteAllText(Path.Combine(sFolder, "schema.xml"), sSchema)
        NewStore = New XmlRecordDatabase With {.Path = sFolder, .SchemaFileName = "schema.xml", .DBFileName = "data.xml"}
    End Function

    Friend Function OpenStore(Optional sSchema As String = People, Optional sFolder As String = Nothing) As XmlRecordDatabase
        OpenStore = NewStore(If(sFolder, NewFolder()), sSchema)
        ' Tests built on OpenStore begin on an inited store that holds the folder's lock.
        Assert.Equal(0, OpenStore.Init())
    End Function

    Friend Function Person(sName As String, Optional sBorn As String = Nothing, Optional sKind As String = Nothing, Optional sColor As String = Nothing) As Object()
        ' Id is Nothing, so InsertRow assigns the next key; Notes and Photo stay empty.
        Return New Object() {Nothing, sName, sBorn, sKind, Nothing, Nothing, sColor}
    End Function

    Friend Function Insert(oDB As XmlRecordDatabase, ParamArray sNames() As String) As XmlRecordDatabase
        For Each sName In sNames
            Assert.Equal(0, oDB.InsertRow(Person(sName)))
        Next
        ' Returns the store so that a call can wrap OpenStore directly.
        Return oDB
    End Function

    Friend Function Names(oDB As XmlRecordDatabase) As String
        Dim oRow() As Object = Nothing
        Dim sNames As New List(Of String)
        ' Reads index 1, the Name field of People. An empty store gives the range 0 To -1, so no
        ' rows are read and the result is an empty string.
        For lIndex As Long = 0 To oDB.NumRows() - 1
            Assert.Equal(0, oDB.RetrieveRowByIndex(lIndex, oRow))
            sNames.Add(CStr(oRow(1)))
        Next
        Return String.Join(",", sNames)
    End Function

    Friend Function SmallPng() As Byte()
        ' A blank 4 by 3 bitmap saved as PNG; each call builds fresh bytes, so tests compare them
        ' by content.
        Using oBitmap As New Bitmap(4, 3), oStream As New MemoryStream()
            oBitmap.Save(oStream, ImageFormat.Png)
            Return oStream.ToArray()
        End Using
    End Function
End Module
