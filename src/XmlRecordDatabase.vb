' Keeps a small record store in memory, loaded from and saved to an XML data file whose layout is
' defined by a separate XML schema file, and shows its rows in WinForms list views and a record
' dialog. Init reads the schema into the field array, takes an exclusive lock file, and loads each
' stored row through InsertRow so it is validated and capped; only then is the store marked ready.
' The list, display, save, update, delete, retrieve and search calls refuse to run before that.
' Rows are Object arrays indexed by schema position with the numeric key in slot 0, kept oldest
' first and trimmed from the front once MaxRecords is exceeded. Methods return 0 on success and 1
' on failure with the reason in LastError; changes reach disk only through SaveXMLDB and
' SaveXMLDBSchema, and Uninit releases the lock.
Imports System.IO
Imports System.Xml
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Threading


Public Class XmlRecordDatabase
    '//Field Type Enum
    Enum FieldTypeEnum
        ''' <summary>
        ''' Numbering starts at 1, so the zero that a new SchemaField holds in eType is not a valid
        ''' type, and GetFieldTypeString reports it as INVALID.
        ''' </summary>
        FieldTypeEnum_alphanumeric = 1
        FieldTypeEnum_numeric
        FieldTypeEnum_datetime
        FieldTypeEnum_text
        FieldTypeEnum_image
        FieldTypeEnum_fingerprint
    End Enum

    '//Database Schema Structure
    Structure SchemaField
        ''' <summary>
        ''' Matched case-insensitively by GetFieldIndex when rows are loaded and fields are looked
        ''' up, but compared with a plain equals by AddCodeToSchema and by the LVColor test in
        ''' FillListView.
        ''' </summary>
        Dim sName As String
        Dim eType As FieldTypeEnum
        ''' <summary>
        ''' The type text as read from the schema; eType is parsed from it by IsValidFieldType, and
        ''' SaveXMLDBSchema writes this text back rather than converting eType.
        ''' </summary>
        Dim sType As String
        ''' <summary>
        ''' Length limits apply only to alphanumeric and numeric fields; zero means no limit, and
        ''' ReadXMLDBSchema stores zero for every other type.
        ''' </summary>
        Dim lMinLength As Long
        Dim lMaxLength As Long
        Dim sPrompt As String
        Dim bKey As Boolean
        Dim bRequired As Boolean
        Dim bListView As Boolean
        ''' <summary>
        ''' Column width in pixels for the list views, 60 when the schema gives none.
        ''' </summary>
        Dim iListViewWidth As Integer
        ''' <summary>
        ''' This class only loads and saves the display flags; the record dialog is handed the whole
        ''' field array in DisplayRecord.
        ''' </summary>
        Dim bDisplayView As Boolean
        Dim bDisplayLargeInput As Boolean
        Dim bHideDisplayViewIfEmpty As Boolean
        Dim bCoded As Boolean
        ''' <summary>
        ''' Only these codes are accepted for a coded field unless AllowInvalidCodes is set; sCodes
        ''' has exactly lNumCodes entries and stays Nothing while lNumCodes is zero.
        ''' </summary>
        Dim sCodes() As String
        Dim lNumCodes As Long
        Dim bFirstTab As Boolean
    End Structure

    ''' <summary>
    ''' File names are joined to m_sPath, so they are relative to it; both must be set before Init.
    ''' </summary>
    Private m_sDBSchemaFileName As String = String.Empty
    Private m_sDBFileName As String = String.Empty
    Private m_sLockFileName As String = String.Empty
    ''' <summary>
    ''' True while m_oLockStream holds the lock file open with FileShare.None, which keeps any other
    ''' instance from opening that lock file and so from loading the same data.
    ''' </summary>
    Private m_bLocked As Boolean = False
    Private m_oLockStream As System.IO.Stream
    Private m_oLV As System.Windows.Forms.ListView

    ''' <summary>
    ''' Positions in the list view's SmallImageList used for the green, red and yellow row icons, so
    ''' that list must hold its images in this order.
    ''' </summary>
    Private ImageListIndexGREEN As Integer = 0
    Private ImageListIndexRED As Integer = 1
    Private ImageListIndexYELLOW As Integer = 2

    Private m_lNumFields As Long = 0
    ''' <summary>
    ''' m_oFields holds m_lNumFields entries in schema order; a row's slot i belongs to field i.
    ''' </summary>
    Private m_oFields() As SchemaField
    Private m_lNumRows As Long = 0
    ''' <summary>
    ''' Each element is an Object array with one slot per field, slot 0 the key; rows stay in
    ''' insertion order, so index 0 is the oldest and the first dropped by TrimDBToMaxRecords.
    ''' </summary>
    Private m_oData() As Object
    ''' <summary>
    ''' Highest key seen so far; a row inserted with an empty key gets this plus one, so the first
    ''' automatic key is 10001 unless the loaded rows hold larger ones. It never falls when rows are
    ''' deleted, so a deleted key is not handed out again in the same session.
    ''' </summary>
    Private m_lMaxKeyValue As Long = 10000

    Private m_bInited As Boolean = False

    Private m_sPath As String = ".\"
    ''' <summary>
    ''' Recomputed whenever Path is set, so the images folder always sits inside the data folder.
    ''' </summary>
    Private m_sImagesPath As String = m_sPath & "xmldbimages\"
    ''' <summary>
    ''' When True, Init deletes and recreates the images folder, discarding whatever files it held.
    ''' </summary>
    Private m_bInitForImages As Boolean = True

    Private m_bAllowInvalidCodes As Boolean = False

    ''' <summary>
    ''' The row cap enforced after every insert and again at the end of Init.
    ''' </summary>
    Private m_lMaxRecords As Long = 10

    ''' <summary>
    ''' Holds the reason for the latest failure and is not cleared on success, so read it only after
    ''' a method returns 1; a successful load can leave a message here from a skipped data element.
    ''' </summary>
    Private m_sLastError As String = String.Empty

    Public Function LastError() As String
        LastError = m_sLastError
    End Function

    Public Function NumRows() As Long
        NumRows = m_lNumRows
    End Function

    Public Function NumFields() As Long
        NumFields = m_lNumFields
    End Function

    ''' <summary>
    ''' Hands back the class's own field array, not a copy, so writing into its elements changes the
    ''' live schema.
    ''' </summary>
    Public Function Fields() As SchemaField()
        Fields = m_oFields
    End Function

    Public Function IsInited() As Boolean
        IsInited = m_bInited
    End Function

    ''' <summary>
    ''' Steps run in a fixed order: schema first, because ReadXMLDB and InsertRow size and validate
    ''' rows by it, then the data load, which also takes the lock, then the row cap. Any failing
    ''' step returns 1 and leaves m_bInited False.
    ''' </summary>
    Public Function Init() As Integer
        Init = 1
        On Error GoTo ErrorHandler

        If m_bInited Then
            m_sLastError = "DB Init cannot be called a secone time."
            Exit Function
        End If

        If String.IsNullOrEmpty(m_sDBFileName) Then
            m_sLastError = "No DB filename specified for DB."
            Exit Function
        End If

        If String.IsNullOrEmpty(m_sDBSchemaFileName) Then
            m_sLastError = "No DB Schema filename specified for DB."
            Exit Function
        End If

        If ReadXMLDBSchema() <> 0 Then
            Exit Function
        End If

        ' A schema file with no field elements loads without error, so an empty field list is
        ' rejected here before any row is read.
        If m_lNumFields = 0 Then
            m_sLastError = "No fields defined in schema."
            Exit Function
        End If

        If ReadXMLDB() <> 0 Then
            Exit Function
        End If

        ' Applies the cap once more after loading; each InsertRow during the load has already
        ' trimmed, so with the default cap of 10 a file of 13 rows keeps only its last 10.
        If TrimDBToMaxRecords() <> 0 Then
            Exit Function
        End If

        ' Recreating the folder clears any image files left from a previous run.
        If (m_bInitForImages) Then
            If (System.IO.Directory.Exists(m_sImagesPath)) Then
                Directory.Delete(m_sImagesPath, True)
            End If
            System.IO.Directory.CreateDirectory(m_sImagesPath)
        End If

        ' Set only after every step has succeeded; a failure after the lock is taken leaves the
        ' lock held until a retried Init or an Uninit releases it.
        m_bInited = True
        Init = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".Init): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Releases the lock file but does not save; call SaveXMLDB first to keep changes made since
    ''' Init.
    ''' </summary>
    Public Function Uninit() As Integer
        Uninit = 1
        On Error GoTo ErrorHandler

        If (m_bLocked) Then
            m_oLockStream.Close()
            ' The lock file is deleted only after its stream is closed, since the open handle
            ' shares nothing with other openers.
            File.Delete(m_sPath & m_sLockFileName)
        End If

        m_bInited = False
        Uninit = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".Uninit): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Rebuilds the list view from all stored rows, newest first, with one column per list-view
    ''' field in schema order and an extra leading icon column when the list view has a
    ''' SmallImageList.
    ''' </summary>
    Public Function FillListView(ByRef oLV As System.Windows.Forms.ListView) As Integer
        FillListView = 1
        On Error GoTo ErrorHandler

        Dim sLVColor As String = ""

        If Not m_bInited Then
            m_sLastError = "DB is not initialized."
            Exit Function
        End If
        m_oLV = oLV

        ' sStep names the phase in progress so the error message shows where a failure happened.
        Dim sStep As String = "clear"
        m_oLV.Clear()
        If Not m_oLV.SmallImageList Is Nothing Then
            ' The icon column has no heading and is five pixels wider than the icons; its presence
            ' shifts every data column right by one, which the item creation below matches.
            m_oLV.Columns.Add("", m_oLV.SmallImageList.ImageSize.Width + 5, HorizontalAlignment.Left)
        End If

        sStep = "columns"
        Dim lField As Long
        For lField = 0 To m_lNumFields - 1
            If m_oFields(lField).bListView Then
                m_oLV.Columns.Add(m_oFields(lField).sPrompt, m_oFields(lField).iListViewWidth, HorizontalAlignment.Left)
            End If
        Next lField

        sStep = "data"
        Dim lRow As Long
        Dim oDataRow() As Object
        Dim oLVI As System.Windows.Forms.ListViewItem
        Dim lSubItem As Long
        ' Counting down adds the newest row first, so the most recent record tops the list.
        For lRow = m_lNumRows - 1 To 0 Step -1
            oDataRow = m_oData(lRow)

            oLVI = Nothing
            sLVColor = ""

            For lSubItem = 0 To m_lNumFields - 1
                If m_oFields(lSubItem).bListView Then
                    ' The key field is field 0 and ReadXMLDBSchema requires it to be a list-view
                    ' field, so each row creates its item here before any sub-item is added to it.
                    If lSubItem = 0 Then
                        sStep = "new"
                        If Not m_oLV.SmallImageList Is Nothing Then
                            ' With icons, the item text fills the icon column, so the key goes
                            ' into the first sub-item instead.
                            oLVI = New System.Windows.Forms.ListViewItem("")
                            oLVI.SubItems.Add(RTrim(oDataRow(lSubItem).ToString))
                        Else
                            ' InsertRow and UpdateRow never store a row with an empty key, so the
                            ' key slot needs no Nothing test before ToString.
                            oLVI = New System.Windows.Forms.ListViewItem(oDataRow(lSubItem).ToString)
                        End If
                    Else
                        sStep = "sub-" & m_oFields(lSubItem).sName
                        If (oDataRow(lSubItem) Is Nothing) Then
                            oLVI.SubItems.Add("")
                        Else
                            oLVI.SubItems.Add(RTrim(oDataRow(lSubItem).ToString))
                        End If
                    End If
                End If

                ' A field named LVColor sets the row colour whether or not it is shown as a
                ' column.
                If (m_oFields(lSubItem).sName = "LVColor") And (Not (oDataRow(lSubItem) Is Nothing)) Then
                    sLVColor = RTrim(oDataRow(lSubItem).ToString)
                End If
            Next

            If (oLVI Is Nothing = False) Then
                ' The value is upper-cased first, so red, Red and RED all give a pink row with the
                ' red icon; an unknown or empty value takes the list view's own background and
                ' sets no icon index.
                Select Case UCase(sLVColor)
                    Case "RED"
                        oLVI.BackColor = Color.Pink
                        If Not m_oLV.SmallImageList Is Nothing Then
                            oLVI.ImageIndex = ImageListIndexRED
                        End If
                    Case "GREEN"
                        oLVI.BackColor = Color.PaleGreen
                        If Not m_oLV.SmallImageList Is Nothing Then
                            oLVI.ImageIndex = ImageListIndexGREEN
                        End If
                    Case "YELLOW"
                        oLVI.BackColor = Color.LightYellow
                        If Not m_oLV.SmallImageList Is Nothing Then
                            oLVI.ImageIndex = ImageListIndexYELLOW
                        End If
                    Case Else
                        oLVI.BackColor = m_oLV.BackColor
                End Select
            End If
            m_oLV.Items.Add(oLVI)
        Next lRow

        FillListView = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".FillListView = " & sStep & "): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Shows only the rows whose indexes SearchDB returned, in that order, which is oldest first;
    ''' unlike FillListView it adds no icon column and sets no row colour. The indexes must be
    ''' current, because any delete or trim since the search shifts rows down.
    ''' </summary>
    Public Function FillListViewWithSearchMatches(ByRef oLV As System.Windows.Forms.ListView, ByRef lMatchingIndexes() As Long, ByRef lNumMatches As Long) As Integer
        FillListViewWithSearchMatches = 1
        On Error GoTo ErrorHandler

        Dim oDataRow() As Object

        If Not m_bInited Then
            m_sLastError = "DB is not initialized."
            Exit Function
        End If
        m_oLV = oLV

        Dim sStep As String = "clear"
        m_oLV.Clear()

        sStep = "columns"
        Dim lField As Long
        For lField = 0 To m_lNumFields - 1
            If m_oFields(lField).bListView Then
                m_oLV.Columns.Add(m_oFields(lField).sPrompt, m_oFields(lField).iListViewWidth, HorizontalAlignment.Left)
            End If
        Next lField

        sStep = "data"
        Dim lMatchIndex As Long
        Dim iRetVal As Integer
        Dim lSubItem As Long
        Dim oLVI As System.Windows.Forms.ListViewItem
        ' lNumMatches bounds the loop, so an array longer than the match count is fine, and a
        ' count of zero yields only the column headers.
        For lMatchIndex = 0 To lNumMatches - 1
            ' An index outside the stored rows ends the fill with 1 and leaves the items added so
            ' far in the list.
            iRetVal = RetrieveRowByIndex(lMatchingIndexes(lMatchIndex), oDataRow)
            If iRetVal <> 0 Then
                Exit Function
            End If

            For lSubItem = 0 To m_lNumFields - 1
                If m_oFields(lSubItem).bListView Then
                    If lSubItem = 0 Then
                        sStep = "new"
                        oLVI = New System.Windows.Forms.ListViewItem(oDataRow(lSubItem).ToString)
                    Else
                        sStep = "sub-" & m_oFields(lSubItem).sName
                        If (oDataRow(lSubItem) Is Nothing) Then
                            oLVI.SubItems.Add("")
                        Else
                            oLVI.SubItems.Add(RTrim(oDataRow(lSubItem).ToString))
                        End If
                    End If
                End If
            Next
            m_oLV.Items.Add(oLVI)
        Next lMatchIndex

        FillListViewWithSearchMatches = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".FillListViewWithSearchMatches = " & sStep & "): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Shows the row at a storage index in the record dialog; with bAllowUpdate the dialog may
    ''' return an edit, which DisplayRecord passes through UpdateRow.
    ''' </summary>
    Public Function DisplayRecordByIndex(ByVal lIndex As Long, Optional ByVal bAllowUpdate As Boolean = False) As Integer
        DisplayRecordByIndex = 1
        On Error GoTo ErrorHandler

        Dim oDataRow() As Object
        Dim iRetVal As Integer

        iRetVal = RetrieveRowByIndex(lIndex, oDataRow)
        If iRetVal <> 0 Then
            Exit Function
        End If

        iRetVal = DisplayRecord(oDataRow, bAllowUpdate)
        If iRetVal <> 0 Then
            Exit Function
        End If

        DisplayRecordByIndex = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".DisplayRecordByIndex): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Looks the key up first; a key with no row fails with its own message rather than opening an
    ''' empty dialog.
    ''' </summary>
    Public Function DisplayRecordByKey(ByVal lKey As Long, Optional ByVal bAllowUpdate As Boolean = False) As Integer
        DisplayRecordByKey = 1
        On Error GoTo ErrorHandler

        Dim oDataRow() As Object
        Dim iRetVal As Integer
        Dim bFound As Boolean

        iRetVal = RetrieveRowByKey(lKey, oDataRow, bFound)
        If iRetVal <> 0 Then
            Exit Function
        End If
        If Not bFound Then
            m_sLastError = "Could not retrieve record by key (" & lKey.ToString & ")."
            Exit Function
        End If

        iRetVal = DisplayRecord(oDataRow, bAllowUpdate)
        If iRetVal <> 0 Then
            Exit Function
        End If

        DisplayRecordByKey = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".DisplayRecordByKey): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Shared by both display entry points, which have already fetched the row.
    ''' </summary>
    Private Function DisplayRecord(ByRef oDataRow() As Object, ByVal bAllowUpdate As Boolean) As Integer
        DisplayRecord = 1
        On Error GoTo ErrorHandler

        Dim iRetVal As Integer
        Dim oDisplayRecord As New frmDisplayRecord
        Dim bUpdate As Boolean

        ' The dialog edits a copy, so an edit that UpdateRow refuses leaves the stored row as it was.
        oDataRow = oDataRow.Clone()
        oDisplayRecord.Display(m_oFields, oDataRow, m_sImagesPath, bAllowUpdate, bUpdate)
        oDisplayRecord = Nothing
        ' An update is attempted only when the dialog call reports one, and UpdateRow finds the
        ' stored row by the key in slot 0 of the edited copy.
        If bUpdate Then
            iRetVal = UpdateRow(oDataRow)
            If iRetVal <> 0 Then
                Exit Function
            End If
        End If

        DisplayRecord = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".DisplayRecord): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Builds m_oFields from the /fields/field elements in document order, filling defaults for
    ''' absent attributes, and enforces the key rules: the first field, and only it, must be a
    ''' numeric list-view key. A missing name or type, an unknown type or a bad number ends the read
    ''' with 1.
    ''' </summary>
    Private Function ReadXMLDBSchema() As Integer
        ReadXMLDBSchema = 1
        On Error GoTo ErrorHandler

        Dim oSF As SchemaField
        Dim sAttributeName As String
        Dim oSchemaDoc As System.Xml.XmlDocument
        Dim oSchemaNode As System.Xml.XmlNode
        Dim oCodeNodes As System.Xml.XmlNodeList
        Dim oSchemaNodes As System.Xml.XmlNodeList

        If (String.IsNullOrEmpty(m_sDBSchemaFileName)) Then
            m_sLastError = "No Schema FileName specified."
            Exit Function
        End If

        If (Not System.IO.File.Exists(m_sPath & m_sDBSchemaFileName)) Then
            m_sLastError = "Schema File does not exist (" & m_sPath & m_sDBSchemaFileName & ")."
            Exit Function
        End If

        oSchemaDoc = New Xml.XmlDocument
        ' With no resolver set, the loader does not fetch external resources that the file refers
        ' to.
        oSchemaDoc.XmlResolver = Nothing
        oSchemaDoc.Load(m_sPath & m_sDBSchemaFileName)
        oSchemaNodes = oSchemaDoc.SelectNodes("/fields/field")
        ' The count restarts at zero; entries are then written from index 0 up, overwriting any
        ' from an earlier read.
        m_lNumFields = 0
        For Each oSchemaNode In oSchemaNodes
            oSF = New SchemaField

            'Name attribute
            sAttributeName = "name"
            If oSchemaNode.Attributes.GetNamedItem(sAttributeName) Is Nothing Then
                m_sLastError = "Missing attribute in schema XML (" & sAttributeName & ")."
                Exit Function
            End If
            oSF.sName = oSchemaNode.Attributes.GetNamedItem(sAttributeName).Value

            'Type attribute
            sAttributeName = "type"
            If oSchemaNode.Attributes.GetNamedItem(sAttributeName) Is Nothing Then
                m_sLastError = "Missing attribute in schema XML (" & oSF.sName & "." & sAttributeName & ")."
                Exit Function
            End If
            oSF.sType = oSchemaNode.Attributes.GetNamedItem(sAttributeName).Value
            If (IsValidFieldType(oSF.sType, oSF.eType) = False) Then
                Exit Function
            End If

            Select Case oSF.eType
                Case FieldTypeEnum.FieldTypeEnum_alphanumeric, FieldTypeEnum.FieldTypeEnum_numeric
                    sAttributeName = "minlength"
                    If oSchemaNode.Attributes.GetNamedItem(sAttributeName) Is Nothing Then
                        oSF.lMinLength = 0
                    Else
                        ' The attribute text is converted to Long implicitly; a non-numeric value
                        ' raises and reaches ErrorHandler.
                        oSF.lMinLength = oSchemaNode.Attributes.GetNamedItem(sAttributeName).Value
                    End If

                    sAttributeName = "maxlength"
                    If oSchemaNode.Attributes.GetNamedItem(sAttributeName) Is Nothing Then
                        oSF.lMaxLength = 0
                    Else
                        oSF.lMaxLength = oSchemaNode.Attributes.GetNamedItem(sAttributeName).Value
                    End If
                Case FieldTypeEnum.FieldTypeEnum_datetime, FieldTypeEnum.FieldTypeEnum_text, FieldTypeEnum.FieldTypeEnum_image, FieldTypeEnum.FieldTypeEnum_fingerprint
                    oSF.lMinLength = 0
                    oSF.lMaxLength = 0
                Case Else
                    m_sLastError = "Unhandled field type (" & Me.GetType.ToString & ".ReadXMLDBSchema): " & GetFieldTypeString(oSF.eType)
                    Exit Function
            End Select

            Select Case oSF.eType
                Case FieldTypeEnum.FieldTypeEnum_alphanumeric, FieldTypeEnum.FieldTypeEnum_numeric, FieldTypeEnum.FieldTypeEnum_datetime, FieldTypeEnum.FieldTypeEnum_text
                    'Listview attribute
                    sAttributeName = "listview"
                    If oSchemaNode.Attributes.GetNamedItem(sAttributeName) Is Nothing Then
                        oSF.bListView = False
                    Else
                        ' Boolean attributes are true only for the text true in any letter case;
                        ' anything else, such as yes or 1, reads as false.
                        oSF.bListView = String.Equals(oSchemaNode.Attributes.GetNamedItem(sAttributeName).Value, "true", StringComparison.CurrentCultureIgnoreCase)
                    End If

                    'ListViewWidth attribute
                    sAttributeName = "listviewwidth"
                    If oSchemaNode.Attributes.GetNamedItem(sAttributeName) Is Nothing Then
                        oSF.iListViewWidth = 60
                    Else
                        ' CInt raises on non-numeric text, which ends the schema read through
                        ' ErrorHandler.
                        oSF.iListViewWidth = CInt(oSchemaNode.Attributes.GetNamedItem(sAttributeName).Value)
                    End If
                Case FieldTypeEnum.FieldTypeEnum_image, FieldTypeEnum.FieldTypeEnum_fingerprint
                    ' Image and fingerprint fields can never be list columns, whatever the schema
                    ' says.
                    oSF.bListView = False
                Case Else
                    m_sLastError = "Unhandled field type (" & Me.GetType.ToString & ".ReadXMLDBSchema): " & GetFieldTypeString(oSF.eType)
                    Exit Function
            End Select


            'Prompt attribute
            sAttributeName = "prompt"
            If oSchemaNode.Attributes.GetNamedItem(sAttributeName) Is Nothing Then
                ' Without a prompt the field name is used, and SaveXMLDBSchema writes a prompt
                ' only when the two differ, so the file round-trips.
                oSF.sPrompt = oSF.sName
            Else
                oSF.sPrompt = oSchemaNode.Attributes.GetNamedItem(sAttributeName).Value
            End If

            'Key data element (attribute)
            sAttributeName = "key"
            If oSchemaNode.Attributes.GetNamedItem(sAttributeName) Is Nothing Then
                oSF.bKey = False
            Else
                oSF.bKey = String.Equals(oSchemaNode.Attributes.GetNamedItem(sAttributeName).Value, "true", StringComparison.CurrentCultureIgnoreCase)
            End If

            'Required data element (attribute)
            sAttributeName = "required"
            If oSchemaNode.Attributes.GetNamedItem(sAttributeName) Is Nothing Then
                oSF.bRequired = False
            Else
                oSF.bRequired = String.Equals(oSchemaNode.Attributes.GetNamedItem(sAttributeName).Value, "true", StringComparison.CurrentCultureIgnoreCase)
            End If

            'FirstTab data element (attribute)
            sAttributeName = "firsttab"
            If oSchemaNode.Attributes.GetNamedItem(sAttributeName) Is Nothing Then
                oSF.bFirstTab = False
            Else
                oSF.bFirstTab = String.Equals(oSchemaNode.Attributes.GetNamedItem(sAttributeName).Value, "true", StringComparison.CurrentCultureIgnoreCase)
            End If

            'DisplayView data element (attribute)
            sAttributeName = "displayview"
            If oSchemaNode.Attributes.GetNamedItem(sAttributeName) Is Nothing Then
                ' Fields are shown by default; only an explicit value other than true hides one.
                oSF.bDisplayView = True
            Else
                oSF.bDisplayView = String.Equals(oSchemaNode.Attributes.GetNamedItem(sAttributeName).Value, "true", StringComparison.CurrentCultureIgnoreCase)
            End If

            'DisplayLargeInput data element (attribute)
            sAttributeName = "displaylargeinput"
            If oSchemaNode.Attributes.GetNamedItem(sAttributeName) Is Nothing Then
                oSF.bDisplayLargeInput = False
            Else
                oSF.bDisplayLargeInput = String.Equals(oSchemaNode.Attributes.GetNamedItem(sAttributeName).Value, "true", StringComparison.CurrentCultureIgnoreCase)
            End If

            'HideDisplayViewIfEmpty data element (attribute)
            sAttributeName = "hidedisplayviewifempty"
            If oSchemaNode.Attributes.GetNamedItem(sAttributeName) Is Nothing Then
                oSF.bHideDisplayViewIfEmpty = False
            Else
                oSF.bHideDisplayViewIfEmpty = String.Equals(oSchemaNode.Attributes.GetNamedItem(sAttributeName).Value, "true", StringComparison.CurrentCultureIgnoreCase)
            End If

            ' The key checks run after listview is parsed, since the last one needs it; with the
            ' first field keyed, numeric and listed, every row carries a visible numeric key in
            ' slot 0.
            If m_lNumFields = 0 And oSF.bKey = False Then
                m_sLastError = "The first field must be defined as the key field."
                Exit Function
            End If

            If (m_lNumFields > 0) And (oSF.bKey = True) Then
                m_sLastError = "The first field is the only field that can be defined as the key field."
                Exit Function
            End If

            If oSF.bKey = True And oSF.eType <> FieldTypeEnum.FieldTypeEnum_numeric Then
                m_sLastError = "The first field (the key field) must be defined as a numeric field."
                Exit Function
            End If

            If oSF.bKey = True And oSF.bListView = False Then
                m_sLastError = "The first field (the key field) must be defined as viewable in the list."
                Exit Function
            End If

            'Coded data elements
            sAttributeName = "coded"
            If oSchemaNode.Attributes.GetNamedItem(sAttributeName) Is Nothing Then
                oSF.bCoded = False
            Else
                oSF.bCoded = String.Equals(oSchemaNode.Attributes.GetNamedItem(sAttributeName).Value, "true", StringComparison.CurrentCultureIgnoreCase)
            End If
            ' Codes come from codes/code children, each element's inner text one code in document
            ' order; a coded field with no such children keeps lNumCodes at zero and sCodes
            ' Nothing.
            If oSF.bCoded Then
                oSF.lNumCodes = 0
                oCodeNodes = Nothing
                'This error trap is being used tos watch the xpath finding nothing.
                On Error Resume Next
                oCodeNodes = oSchemaNode.SelectNodes("codes/code")
                On Error GoTo ErrorHandler
                If (oCodeNodes Is Nothing) = False Then
                    For Each oCodeNode As System.Xml.XmlNode In oCodeNodes
                        oSF.lNumCodes = oSF.lNumCodes + 1
                        ' The array grows by one per code, keeping its upper bound at lNumCodes -
                        ' 1.
                        ReDim Preserve oSF.sCodes(oSF.lNumCodes - 1)
                        oSF.sCodes(oSF.lNumCodes - 1) = oCodeNode.InnerText
                        oSF.bCoded = True
                    Next
                End If
            End If

            ' A field is added only after all its checks pass, so a failed read leaves
            ' m_lNumFields at the count of fields that passed.
            m_lNumFields = m_lNumFields + 1
            ReDim Preserve m_oFields(m_lNumFields - 1)
            m_oFields(m_lNumFields - 1) = oSF
        Next

        ReadXMLDBSchema = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".ReadXMLDBSchema): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Maps the schema type text to the enum for the six listed spellings; on failure eFieldType is
    ''' left unchanged and the message is set here, so the caller only has to exit.
    ''' </summary>
    Private Function IsValidFieldType(ByVal sType As String, ByRef eFieldType As FieldTypeEnum) As Boolean
        Select Case sType
            Case "alphanumeric"
                IsValidFieldType = True
                eFieldType = FieldTypeEnum.FieldTypeEnum_alphanumeric
            Case "numeric"
                IsValidFieldType = True
                eFieldType = FieldTypeEnum.FieldTypeEnum_numeric
            Case "datetime"
                IsValidFieldType = True
                eFieldType = FieldTypeEnum.FieldTypeEnum_datetime
            Case "text"
                IsValidFieldType = True
                eFieldType = FieldTypeEnum.FieldTypeEnum_text
            Case "image"
                IsValidFieldType = True
                eFieldType = FieldTypeEnum.FieldTypeEnum_image
            Case "fingerprint"
                IsValidFieldType = True
                eFieldType = FieldTypeEnum.FieldTypeEnum_fingerprint
            Case Else
                IsValidFieldType = False
                m_sLastError = "Unhandled field type (" & sType & ")."
        End Select
    End Function

    ''' <summary>
    ''' Inverse of IsValidFieldType, used to build error messages; any value outside the enum gives
    ''' INVALID.
    ''' </summary>
    Private Function GetFieldTypeString(ByVal eType As FieldTypeEnum) As String
        Select Case eType
            Case FieldTypeEnum.FieldTypeEnum_alphanumeric
                GetFieldTypeString = "alphanumeric"
            Case FieldTypeEnum.FieldTypeEnum_numeric
                GetFieldTypeString = "numeric"
            Case FieldTypeEnum.FieldTypeEnum_datetime
                GetFieldTypeString = "datetime"
            Case FieldTypeEnum.FieldTypeEnum_text
                GetFieldTypeString = "text"
            Case FieldTypeEnum.FieldTypeEnum_image
                GetFieldTypeString = "image"
            Case FieldTypeEnum.FieldTypeEnum_fingerprint
                GetFieldTypeString = "fingerprint"
            Case Else
                GetFieldTypeString = "INVALID"
        End Select
    End Function

    ''' <summary>
    ''' Takes the lock and, if the data file exists, turns each /rows/row into an Object array sized
    ''' to the schema and passes it to InsertRow, which validates it, assigns a key when slot 0 is
    ''' empty and applies the cap. A missing data file is not an error: the store starts empty, the
    ''' lock is still held, and SaveXMLDB will create the file.
    ''' </summary>
    Private Function ReadXMLDB() As Integer
        ReadXMLDB = 1
        On Error GoTo ErrorHandler

        Dim iRetVal As Integer
        Dim oDataRow() As Object
        Dim oField As SchemaField
        Dim lFieldIndex As Long
        Dim sAttributeName As String
        Dim sBase64 As String
        Dim oXMLDoc As System.Xml.XmlDocument
        Dim oXMLNode As System.Xml.XmlNode
        Dim oDataElementNodes As System.Xml.XmlNodeList
        Dim oXMLNodes As System.Xml.XmlNodeList

        m_lNumRows = 0

        If (String.IsNullOrEmpty(m_sDBFileName)) Then
            m_sLastError = "No DB FileName specified."
            Exit Function
        End If

        ' The lock file sits beside the data file, named after it with .lock appended.
        m_sLockFileName = m_sDBFileName & ".lock"
        ' A lock still held from an Init that failed is released first, so a retry can take it.
        If (m_bLocked) Then
            m_oLockStream.Close()
        End If
        m_bLocked = False
        iRetVal = LockDB()
        If (iRetVal <> 0) Then
            Exit Function
        End If

        ' Because the lock is taken first, a store whose data file does not exist yet is locked
        ' all the same.
        If (System.IO.File.Exists(m_sPath & m_sDBFileName) = False) Then
            'Nothing to read
            ReadXMLDB = 0
            Exit Function 'Return Success
        End If

        oXMLDoc = New Xml.XmlDocument
        oXMLDoc.XmlResolver = Nothing
        oXMLDoc.Load(m_sPath & m_sDBFileName)
        oXMLDoc.PreserveWhitespace = False
        oXMLNodes = oXMLDoc.SelectNodes("/rows/row")
        For Each oXMLNode In oXMLNodes
            oDataElementNodes = oXMLNode.SelectNodes("dataelement")
            ' A fresh array per row, every slot Nothing until a data element fills it, so fields
            ' missing from the file stay Nothing.
            ReDim oDataRow(m_lNumFields - 1)
            For Each oDataElementNode As System.Xml.XmlNode In oDataElementNodes
                ' An element without a field attribute raises here and ends the load through
                ' ErrorHandler.
                sAttributeName = oDataElementNode.Attributes.GetNamedItem("field").Value
                ' Elements naming no schema field are skipped, though GetFieldIndex has already
                ' put its message in m_sLastError.
                iRetVal = GetFieldIndex(sAttributeName, lFieldIndex)
                If (iRetVal = 0) Then
                    oField = m_oFields(lFieldIndex)
                    Select Case oField.eType
                        Case FieldTypeEnum.FieldTypeEnum_alphanumeric, FieldTypeEnum.FieldTypeEnum_numeric, FieldTypeEnum.FieldTypeEnum_datetime, FieldTypeEnum.FieldTypeEnum_text
                            ' Values are stored as trimmed strings whatever the field type;
                            ' numbers and dates are not converted.
                            oDataRow(lFieldIndex) = TrimEx(oDataElementNode.InnerText)
                        Case FieldTypeEnum.FieldTypeEnum_image, FieldTypeEnum.FieldTypeEnum_fingerprint
                            sBase64 = TrimEx(oDataElementNode.InnerText)
                            If (String.IsNullOrEmpty(sBase64) = False) Then
                                ' Binary fields are held as byte arrays decoded from base64; text
                                ' that is not valid base64 raises and ends the load.
                                oDataRow(lFieldIndex) = Convert.FromBase64String(sBase64)
                            End If
                        Case Else
                            m_sLastError = "Unhandled field type (" & Me.GetType.ToString & ".ReadXMLDB): " & GetFieldTypeString(oField.eType)
                            Exit Function
                    End Select
                End If
            Next

            ' A row that fails validation, or repeats a key already loaded, stops the whole load,
            ' so Init fails.
            iRetVal = InsertRow(oDataRow)
            If iRetVal <> 0 Then
                Exit Function
            End If
        Next

        ReadXMLDB = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".ReadXMLDB): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Tries up to ten times, sleeping one second after each miss, so a lock held elsewhere blocks
    ''' the calling thread for about ten seconds before failing.
    ''' </summary>
    Private Function LockDB() As Integer
        Dim iNumAttempts As Integer

        LockDB = 1
        On Error GoTo ErrorHandler

        For iNumAttempts = 1 To 10 Step 1
            LockDBLl()
            If (m_bLocked = True) Then
                Exit For
            End If
            Threading.Thread.Sleep(1000)
        Next

        If (m_bLocked = False) Then
            m_sLastError = "DB file could not be accessed because of sharing concerns (" & m_sDBFileName & ")."
            Exit Function
        End If

        LockDB = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".LockDB): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' One attempt: opening with FileShare.None fails while any other handle has the file open, and
    ''' the exception is swallowed so that only m_bLocked tells the result.
    ''' </summary>
    Private Sub LockDBLl()
        Try
            ' OpenOrCreate makes the lock file on first use; its contents are never read or
            ' written.
            m_oLockStream = File.Open(m_sPath & m_sLockFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            m_bLocked = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes every row in storage order as a row element holding one dataelement per schema field,
    ''' named by a field attribute, which is the layout ReadXMLDB reads back.
    ''' </summary>
    Public Function SaveXMLDB() As Integer
        SaveXMLDB = 1
        On Error GoTo ErrorHandler

        Dim oDataRow() As Object
        Dim lRow As Long
        Dim lDataElement As Long
        Dim oAttribute As Xml.XmlAttribute
        Dim oDoc As Xml.XmlDocument
        Dim oXMLNode As Xml.XmlNode
        Dim oXMLNodeChild As Xml.XmlNode
        Dim oXMLNodeRows As Xml.XmlNode

        If Not m_bInited Then
            m_sLastError = "DB is not initialized."
            Exit Function
        End If

        oDoc = New Xml.XmlDocument

        'Add the first node--the root node
        oXMLNodeRows = oDoc.CreateElement("rows")
        oDoc.AppendChild(oXMLNodeRows)

        For lRow = 0 To m_lNumRows - 1
            oDataRow = m_oData(lRow)

            oXMLNode = oDoc.CreateElement("row")

            For lDataElement = 0 To m_lNumFields - 1
                oXMLNodeChild = oDoc.CreateElement("dataelement")

                oAttribute = oDoc.CreateAttribute("field")
                oAttribute.Value = m_oFields(lDataElement).sName
                oXMLNodeChild.Attributes.Append(oAttribute)

                'Add in values for xml ex: <dataelement field="name">data goes here</dataelement> 
                Select Case m_oFields(lDataElement).eType
                    Case FieldTypeEnum.FieldTypeEnum_alphanumeric, FieldTypeEnum.FieldTypeEnum_numeric, FieldTypeEnum.FieldTypeEnum_text
                        ' Empty slots are written as empty elements, which ReadXMLDB reads back as
                        ' empty strings for text types and as Nothing for binary ones.
                        If (oDataRow(lDataElement) Is Nothing) Then
                            oXMLNodeChild.InnerText = ""
                        Else
                            oXMLNodeChild.InnerText = oDataRow(lDataElement).ToString
                        End If
                    Case FieldTypeEnum.FieldTypeEnum_datetime
                        If (oDataRow(lDataElement) Is Nothing) Then
                            oXMLNodeChild.InnerText = ""
                        Else
                            ' Dates are normalised by GetDateExtra, so an eight-character yyyymmdd
                            ' value is written as mm/dd/yyyy, and a value neither form accepts is
                            ' written empty.
                            oXMLNodeChild.InnerText = GetDateExtra(oDataRow(lDataElement).ToString)
                        End If
                    Case FieldTypeEnum.FieldTypeEnum_image, FieldTypeEnum.FieldTypeEnum_fingerprint
                        If (oDataRow(lDataElement) Is Nothing) Then
                            oXMLNodeChild.InnerText = ""
                        Else
                            ' The slot must hold a byte array, as ReadXMLDB stores it.
                            oXMLNodeChild.InnerText = Convert.ToBase64String(oDataRow(lDataElement))
                        End If
                    Case Else
                        m_sLastError = "Unhandled field type (" & Me.GetType.ToString & ".SaveXMLDB): " & GetFieldTypeString(m_oFields(lDataElement).eType)
                        Exit Function
                End Select
                oXMLNode.AppendChild(oXMLNodeChild)
            Next
            oXMLNodeRows.AppendChild(oXMLNode)
        Next

        ' The old file is deleted before the new document is saved in its place.
        If System.IO.File.Exists(m_sPath & m_sDBFileName) Then
            System.IO.File.Delete(m_sPath & m_sDBFileName)
        End If
        oDoc.Save(m_sPath & m_sDBFileName)

        SaveXMLDB = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".SaveXMLDB): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Writes m_oFields back in the format ReadXMLDBSchema reads, leaving out attributes whose
    ''' values equal the reader's defaults; codes added by AddCodeToSchema reach the schema file
    ''' only through this call.
    ''' </summary>
    Public Function SaveXMLDBSchema() As Integer
        SaveXMLDBSchema = 1
        On Error GoTo ErrorHandler

        Dim oAttribute As Xml.XmlAttribute
        Dim oDoc As Xml.XmlDocument
        Dim oField As SchemaField
        Dim lField As Long
        Dim lCode As Long
        Dim oXMLNodeField As Xml.XmlNode
        Dim oXMLNodeCodes As Xml.XmlNode
        Dim oXMLNodeCode As Xml.XmlNode
        Dim oXMLNodeFields As Xml.XmlNode

        If Not m_bInited Then
            m_sLastError = "DB is not initialized."
            Exit Function
        End If

        oDoc = New Xml.XmlDocument

        'Add the first node--the root node
        oXMLNodeFields = oDoc.CreateElement("fields")
        oDoc.AppendChild(oXMLNodeFields)

        For lField = 0 To m_lNumFields - 1
            oField = m_oFields(lField)

            oXMLNodeField = oDoc.CreateElement("field")

            oAttribute = oDoc.CreateAttribute("name")
            oAttribute.Value = oField.sName
            oXMLNodeField.Attributes.Append(oAttribute)

            oAttribute = oDoc.CreateAttribute("type")
            oAttribute.Value = oField.sType
            oXMLNodeField.Attributes.Append(oAttribute)

            If (oField.lMinLength > 0) Then
                oAttribute = oDoc.CreateAttribute("minlength")
                oAttribute.Value = oField.lMinLength.ToString
                oXMLNodeField.Attributes.Append(oAttribute)
            End If

            If (oField.lMaxLength > 0) Then
                oAttribute = oDoc.CreateAttribute("maxlength")
                oAttribute.Value = oField.lMaxLength.ToString
                oXMLNodeField.Attributes.Append(oAttribute)
            End If

            oAttribute = oDoc.CreateAttribute("listview")
            ' Boolean.ToString gives True or False, which the reader's case-insensitive comparison
            ' with true reads back correctly.
            oAttribute.Value = oField.bListView.ToString
            oXMLNodeField.Attributes.Append(oAttribute)

            If (oField.bListView = True) Then
                oAttribute = oDoc.CreateAttribute("listviewwidth")
                oAttribute.Value = oField.iListViewWidth.ToString
                oXMLNodeField.Attributes.Append(oAttribute)
            End If

            If (String.Equals(oField.sName, oField.sPrompt) = False) Then
                oAttribute = oDoc.CreateAttribute("prompt")
                oAttribute.Value = oField.sPrompt
                oXMLNodeField.Attributes.Append(oAttribute)
            End If

            If oField.bCoded Then
                'Set our coded attribute.
                oAttribute = oDoc.CreateAttribute("coded")
                oAttribute.Value = oField.bCoded.ToString
                oXMLNodeField.Attributes.Append(oAttribute)
            End If

            oAttribute = oDoc.CreateAttribute("required")
            oAttribute.Value = oField.bRequired.ToString
            oXMLNodeField.Attributes.Append(oAttribute)

            oAttribute = oDoc.CreateAttribute("firsttab")
            oAttribute.Value = oField.bFirstTab.ToString
            oXMLNodeField.Attributes.Append(oAttribute)

            If (oField.bKey = True) Then
                oAttribute = oDoc.CreateAttribute("key")
                oAttribute.Value = oField.bKey.ToString
                oXMLNodeField.Attributes.Append(oAttribute)
            End If

            oAttribute = oDoc.CreateAttribute("required")
            oAttribute.Value = oField.bRequired.ToString
            oXMLNodeField.Attributes.Append(oAttribute)

            If (oField.bDisplayView = False) Then
                oAttribute = oDoc.CreateAttribute("displayview")
                oAttribute.Value = oField.bDisplayView.ToString
                oXMLNodeField.Attributes.Append(oAttribute)
            End If

            If (oField.bDisplayLargeInput = True) Then
                oAttribute = oDoc.CreateAttribute("displaylargeinput")
                oAttribute.Value = oField.bDisplayLargeInput.ToString
                oXMLNodeField.Attributes.Append(oAttribute)
            End If

            If (oField.bHideDisplayViewIfEmpty = True) Then
                oAttribute = oDoc.CreateAttribute("hidedisplayviewifempty")
                oAttribute.Value = oField.bHideDisplayViewIfEmpty.ToString
                oXMLNodeField.Attributes.Append(oAttribute)
            End If

            ' A coded field with no codes still gets an empty codes element.
            If (oField.bCoded = True) Then
                'Create our node for our codes.
                oXMLNodeCodes = oDoc.CreateElement("codes")

                If (oField.lNumCodes > 0) Then
                    'Creates our code items.
                    For lCode = LBound(oField.sCodes) To UBound(oField.sCodes)
                        oXMLNodeCode = oDoc.CreateElement("code")
                        oXMLNodeCode.InnerText = oField.sCodes(lCode)
                        oXMLNodeCodes.AppendChild(oXMLNodeCode)
                    Next
                End If
                'Assign our codes to our field item.
                oXMLNodeField.AppendChild(oXMLNodeCodes)
            End If

            oXMLNodeFields.AppendChild(oXMLNodeField)
        Next

        If System.IO.File.Exists(m_sPath & m_sDBSchemaFileName) Then
            System.IO.File.Delete(m_sPath & m_sDBSchemaFileName)
        End If
        oDoc.Save(m_sPath & m_sDBSchemaFileName)

        SaveXMLDBSchema = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".SaveXMLDBSchema): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Appends a row after checking its size, key and field values, then applies the row cap, which
    ''' can remove the oldest row and so shift every stored index by one. It has no init check,
    ''' since ReadXMLDB calls it while Init is loading. The caller's array itself becomes the stored
    ''' row, so later writes to it change the store.
    ''' </summary>
    Public Function InsertRow(ByRef oDataRow() As Object) As Integer
        InsertRow = 1
        On Error GoTo ErrorHandler

        Dim bDupKeyValue As Boolean
        Dim bValid As Boolean
        Dim iRetVal As Integer

        If UBound(oDataRow) <> m_lNumFields - 1 Then
            m_sLastError = "Invalid data row for insert: incorrect size."
            Exit Function
        End If

        ' An empty or Nothing key gets the next automatic value, written into the caller's array;
        ' for example with m_lMaxKeyValue at 10005 the row gets key 10006.
        If String.IsNullOrEmpty(oDataRow(0)) Then
            m_lMaxKeyValue = m_lMaxKeyValue + 1
            oDataRow(0) = m_lMaxKeyValue
        End If

        ' The key is converted to Long for the lookup, so a non-numeric key raises and the insert
        ' fails through ErrorHandler.
        iRetVal = IsKeyValueAlreadyUsed(oDataRow(0), bDupKeyValue)
        If iRetVal <> 0 Then
            Exit Function
        End If
        If bDupKeyValue Then
            m_sLastError = "Invalid data row for insert: duplicate key values not allowed (" & m_oFields(0).sName & " = " & oDataRow(0) & ")."
            Exit Function
        End If

        ' Validation returns 0 with bValid False for bad data, and the reason is already in
        ' m_sLastError.
        iRetVal = ValidateFieldsForRow(oDataRow, bValid)
        If iRetVal <> 0 Then
            Exit Function
        End If
        If (bValid = False) Then
            Exit Function
        End If

        ' An explicit key above the counter raises it, so later automatic keys stay above every
        ' stored key.
        If oDataRow(0) > m_lMaxKeyValue Then
            m_lMaxKeyValue = oDataRow(0)
        End If
        m_lNumRows = m_lNumRows + 1
        ReDim Preserve m_oData(m_lNumRows - 1)
        m_oData(m_lNumRows - 1) = oDataRow

        ' If the new row pushes the count over MaxRecords, the oldest row is removed; with a cap
        ' of 0 the row just added is removed again.
        iRetVal = TrimDBToMaxRecords()
        If iRetVal <> 0 Then
            Exit Function
        End If

        InsertRow = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".InsertRow): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Replaces the stored row whose key matches slot 0 with the given array, after the same
    ''' validation InsertRow uses. The key cannot be changed this way, the key counter is untouched,
    ''' and the row keeps its position, so its place in the trim order does not change.
    ''' </summary>
    Public Function UpdateRow(ByRef oDataRow() As Object) As Integer
        UpdateRow = 1
        On Error GoTo ErrorHandler

        Dim bFound As Boolean
        Dim bValid As Boolean
        Dim iRetVal As Integer
        Dim lIndex As Long

        If Not m_bInited Then
            m_sLastError = "DB is not initialized."
            Exit Function
        End If

        If UBound(oDataRow) <> m_lNumFields - 1 Then
            m_sLastError = "Invalid data row for update: incorrect size."
            Exit Function
        End If

        If String.IsNullOrEmpty(oDataRow(0)) Then
            m_sLastError = "Invalid data row for update: empty key value."
            Exit Function
        End If

        ' Slot 0 is converted to Long here; a key that is not numeric raises.
        iRetVal = IsKeyValueAlreadyUsedLl(oDataRow(0), bFound, lIndex)
        If iRetVal <> 0 Then
            Exit Function
        End If
        If (bFound = False) Then
            m_sLastError = "Invalid data row for update: key value not found (" & m_oFields(0).sName & " = " & oDataRow(0) & ")."
            Exit Function
        End If

        iRetVal = ValidateFieldsForRow(oDataRow, bValid)
        If iRetVal <> 0 Then
            Exit Function
        End If
        If (bValid = False) Then
            Exit Function
        End If

        ' The stored array is replaced by the caller's, not copied into.
        m_oData(lIndex) = oDataRow

        UpdateRow = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".UpdateRow): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Public entry with the init check; the work is in DeleteRowByIndexLl.
    ''' </summary>
    Public Function DeleteRowByIndex(ByRef lIndex As Long) As Integer
        DeleteRowByIndex = 1

        If Not m_bInited Then
            m_sLastError = "DB is not initialized."
            Exit Function
        End If

        DeleteRowByIndex = DeleteRowByIndexLl(lIndex)
    End Function

    ''' <summary>
    ''' Also used by TrimDBToMaxRecords while Init loads the rows, before the store is initialized.
    ''' </summary>
    Private Function DeleteRowByIndexLl(ByVal lIndex As Long) As Integer
        ' Removes one row by shifting later rows down a place and shrinking the array, so order is
        ' kept; for example deleting index 1 from A, B, C, D leaves A, C, D with C now at index 1.
        DeleteRowByIndexLl = 1
        On Error GoTo ErrorHandler

        If (lIndex < LBound(m_oData)) Or (lIndex > UBound(m_oData)) Then
            m_sLastError = "Invalid row index to delete."
            Exit Function
        End If

        For i As Long = lIndex To m_lNumRows - 2
            m_oData(i) = m_oData(i + 1)
        Next

        m_lNumRows = m_lNumRows - 1
        ' Removing the last row leaves an empty array with upper bound -1, so the bounds checks
        ' then refuse every index.
        ReDim Preserve m_oData(m_lNumRows - 1)

        DeleteRowByIndexLl = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".DeleteRowByIndex): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' A key with no row is not an error: the call returns 0 and nothing is removed.
    ''' </summary>
    Public Function DeleteRowByKey(ByVal lKey As Long) As Integer
        DeleteRowByKey = 1
        On Error GoTo ErrorHandler

        Dim bFound As Boolean
        Dim iRetVal As Integer
        Dim lIndex As Long

        If Not m_bInited Then
            m_sLastError = "DB is not initialized."
            Exit Function
        End If

        iRetVal = IsKeyValueAlreadyUsedLl(lKey, bFound, lIndex)
        If iRetVal <> 0 Then
            Exit Function
        End If
        If (bFound = True) Then
            iRetVal = DeleteRowByIndex(lIndex)
            If iRetVal <> 0 Then
                Exit Function
            End If
        End If

        DeleteRowByKey = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".DeleteRowByKey): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Hands back the stored array itself, so writing into its slots changes the store without any
    ''' validation; DisplayRecord clones it before editing.
    ''' </summary>
    Public Function RetrieveRowByIndex(ByVal lIndex As Long, ByRef oDataRow() As Object) As Integer
        RetrieveRowByIndex = 1
        On Error GoTo ErrorHandler

        If Not m_bInited Then
            m_sLastError = "DB is not initialized."
            Exit Function
        End If

        If (lIndex < LBound(m_oData)) Or (lIndex > UBound(m_oData)) Then
            m_sLastError = "Invalid row index to retrieve."
            Exit Function
        End If

        oDataRow = m_oData(lIndex)

        RetrieveRowByIndex = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".RetrieveRowByIndex): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' bFound tells a missing key apart from a failure: the call returns 0 whenever the lookup
    ''' itself worked, and oDataRow is left as it was when the key is absent.
    ''' </summary>
    Public Function RetrieveRowByKey(ByVal lKey As Long, ByRef oDataRow() As Object, ByRef bFound As Boolean) As Integer
        RetrieveRowByKey = 1
        On Error GoTo ErrorHandler

        Dim iRetVal As Integer
        Dim lIndex As Long

        If Not m_bInited Then
            m_sLastError = "DB is not initialized."
            Exit Function
        End If

        iRetVal = IsKeyValueAlreadyUsedLl(lKey, bFound, lIndex)
        If iRetVal <> 0 Then
            Exit Function
        End If
        If (bFound = True) Then
            iRetVal = RetrieveRowByIndex(lIndex, oDataRow)
            If iRetVal <> 0 Then
                Exit Function
            End If
        End If

        RetrieveRowByKey = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".RetrieveRowByKey): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Tests every row against a criteria row laid out like a data row, where an empty or Nothing
    ''' slot means any value, and collects the indexes of rows matching all criteria in ascending
    ''' order.
    ''' </summary>
    Public Function SearchDB(ByRef oSearchDataRow() As Object, ByRef lMatchingIndexes() As Long, ByRef lNumMatches As Long) As Integer
        SearchDB = 1
        On Error GoTo ErrorHandler

        Dim bIsMatch As Boolean
        Dim lRow As Long
        Dim lField As Long
        Dim oDataRow() As Object

        If Not m_bInited Then
            m_sLastError = "DB is not initialized."
            Exit Function
        End If

        lNumMatches = 0
        For lRow = 0 To m_lNumRows - 1
            oDataRow = m_oData(lRow)
            bIsMatch = True
            For lField = 0 To m_lNumFields - 1
                ' Alphanumeric and numeric fields match by case-insensitive prefix, so ab matches
                ' Abc and 10 matches key 10001; datetime fields need an equal normalised date;
                ' text and binary fields cannot be searched.
                If ((oSearchDataRow(lField) Is Nothing = False) And (String.IsNullOrEmpty(oSearchDataRow(lField)) = False)) Then
                    Select Case m_oFields(lField).eType
                        Case FieldTypeEnum.FieldTypeEnum_alphanumeric, FieldTypeEnum.FieldTypeEnum_numeric
                            If (String.Compare(oSearchDataRow(lField), Left(oDataRow(lField), Len(oSearchDataRow(lField))), True) <> 0) Then
                                bIsMatch = False
                                Exit For
                            End If
                        Case FieldTypeEnum.FieldTypeEnum_datetime
                            ' Criteria are checked inside the row loop, so a bad datetime value or
                            ' a text or binary criterion is reported only when the store holds at
                            ' least one row; with no rows the search returns 0 and no matches.
                            If (IsDateExtra(oSearchDataRow(lField)) = False) Then
                                m_sLastError = "Invalid search value for datetime field (" & m_oFields(lField).sName & " = " & oSearchDataRow(lField) & ")."
                                Exit Function
                            End If
                            ' The criterion and the stored value are both normalised by
                            ' GetDateExtra and must then be equal; an empty stored value never matches.
                            If (Object.Equals(GetDateExtra(oSearchDataRow(lField)), GetDateExtra(oDataRow(lField) & "")) = False) Then
                                bIsMatch = False
                                Exit For
                            End If
                        Case FieldTypeEnum.FieldTypeEnum_text, FieldTypeEnum.FieldTypeEnum_image, FieldTypeEnum.FieldTypeEnum_fingerprint
                            m_sLastError = "Invalid search value for " & GetFieldTypeString(m_oFields(lField).eType) & " field (" & GetFieldTypeString(m_oFields(lField).eType) & " fields cannot be used for search criteria)."
                            Exit Function
                        Case Else
                            m_sLastError = "Unhandled field type (" & Me.GetType.ToString & ".SearchDB): " & GetFieldTypeString(m_oFields(lField).eType)
                            Exit Function
                    End Select
                End If
            Next
            If (bIsMatch = True) Then
                lNumMatches = lNumMatches + 1
                ' The caller's array is grown one match at a time; with no matches it is left as
                ' passed in, so read only the first lNumMatches entries.
                ReDim Preserve lMatchingIndexes(lNumMatches - 1)
                lMatchingIndexes(lNumMatches - 1) = lRow
            End If
        Next

        SearchDB = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".SearchDB): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Linear scan from the oldest row, returning the first row whose key equals lKey; lIndex is
    ''' left unchanged when nothing matches, so callers test bFound before using it.
    ''' </summary>
    Private Function IsKeyValueAlreadyUsedLl(ByVal lKey As Long, ByRef bFound As Boolean, ByRef lIndex As Long) As Integer
        IsKeyValueAlreadyUsedLl = 1
        On Error GoTo ErrorHandler

        Dim lRow As Long
        Dim oDataRow() As Object

        bFound = False
        For lRow = 0 To m_lNumRows - 1
            oDataRow = m_oData(lRow)
            ' The slot is compared with late binding, so a key loaded from the file as the string
            ' 10001 equals the Long 10001.
            If oDataRow(0) = lKey Then
                lIndex = lRow
                bFound = True
                Exit For
            End If
        Next

        IsKeyValueAlreadyUsedLl = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".sKeyValueAlreadyUsedLl): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Wrapper for InsertRow that drops the row index.
    ''' </summary>
    Private Function IsKeyValueAlreadyUsed(ByVal lKey As Long, ByRef bFound As Boolean) As Integer
        IsKeyValueAlreadyUsed = 1
        On Error GoTo ErrorHandler

        Dim iRetVal As Integer
        Dim lIndex As Long

        iRetVal = IsKeyValueAlreadyUsedLl(lKey, bFound, lIndex)
        If iRetVal <> 0 Then
            Exit Function
        End If

        IsKeyValueAlreadyUsed = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".IsKeyValueAlreadyUsed): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' For parsing with an XmlTextReader: succeeds when the reader's current node has the expected
    ''' local name, and reports a mismatch or a reader exception with its own message.
    ''' </summary>
    Private Function ValidateCurrentElement(ByRef oXMLReader As System.Xml.XmlTextReader, ByVal sElementName As String) As Integer
        ValidateCurrentElement = 1

        Try
            If (oXMLReader.LocalName <> sElementName) Then
                m_sLastError = "Incorrect next element in XML - expected <" & sElementName & ">; found <" & oXMLReader.LocalName & ">."
                Exit Function
            End If
        Catch
            m_sLastError = "Missing next element in XML - <" & sElementName & ">."
            Exit Function
        End Try

        ValidateCurrentElement = 0
    End Function

    ''' <summary>
    ''' Same test for a closing tag, and on success consumes it with ReadEndElement; an exception
    ''' from the reader, such as when the current node is not an end tag, gives the
    ''' missing-end-element message.
    ''' </summary>
    Private Function ValidateEndElement(ByRef oXMLReader As System.Xml.XmlTextReader, ByVal sElementName As String) As Integer
        ValidateEndElement = 1

        Try
            If (oXMLReader.LocalName <> sElementName) Then
                m_sLastError = "Incorrect end element in XML - expected </" & sElementName & ">; found </" & oXMLReader.LocalName & ">."
                Exit Function
            End If

            oXMLReader.ReadEndElement()
        Catch
            m_sLastError = "Missing end element in XML - <" & sElementName & ">."
            Exit Function
        End Try

        ValidateEndElement = 0
    End Function

    ''' <summary>
    ''' Stores a value into the caller's row by field name, checking only coded fields against their
    ''' code list; length, required and date rules wait for InsertRow or UpdateRow.
    ''' </summary>
    Public Function SetFieldValue(ByVal sFieldName As String, ByVal oValue As Object, ByRef oDataRow() As Object) As Integer
        SetFieldValue = 1
        On Error GoTo ErrorHandler

        Dim lIndex As Long
        Dim iRetVal As Integer

        iRetVal = GetFieldIndex(sFieldName, lIndex)
        If iRetVal <> 0 Then
            Exit Function
        End If

        If m_bAllowInvalidCodes = False AndAlso m_oFields(lIndex).bCoded = True Then
            ' Array.IndexOf returns one below the lower bound when the value is absent, which is
            ' -1 for these zero-based arrays. A coded field with no codes has sCodes Nothing, so
            ' IndexOf raises and the call fails through ErrorHandler, as it does for a Nothing
            ' value.
            If Array.IndexOf(m_oFields(lIndex).sCodes, oValue.ToString) < LBound(m_oFields(lIndex).sCodes) Then
                m_sLastError = "Invalid value for coded field (" & m_oFields(lIndex).sName & " = " & oValue & ")."
                Exit Function
            End If
        End If

        oDataRow(lIndex) = oValue

        SetFieldValue = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".SetFieldValue(" & sFieldName & ")): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Case-insensitive lookup of a field's schema position, the first match winning; lIndex is -1
    ''' on failure.
    ''' </summary>
    Public Function GetFieldIndex(ByVal sFieldName As String, ByRef lIndex As Long) As Integer
        GetFieldIndex = 1
        On Error GoTo ErrorHandler

        Dim bFound As Boolean
        Dim lField As Long

        bFound = False
        lIndex = -1
        For lField = 0 To m_lNumFields - 1
            If (String.Equals(sFieldName, m_oFields(lField).sName, StringComparison.InvariantCultureIgnoreCase)) Then
                lIndex = lField
                bFound = True
                Exit For
            End If
        Next
        If (bFound = False) Then
            m_sLastError = "Invalid field name (" & sFieldName & ")."
            Exit Function
        End If

        GetFieldIndex = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".GetFieldIndex): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Reads a slot from the caller's row by field name, with no check that the row has the
    ''' schema's size.
    ''' </summary>
    Public Function GetFieldValue(ByVal sFieldName As String, ByRef oValue As Object, ByRef oDataRow() As Object) As Integer
        GetFieldValue = 1
        On Error GoTo ErrorHandler

        Dim iRetVal As Integer
        Dim lIndex As Long

        iRetVal = GetFieldIndex(sFieldName, lIndex)
        If iRetVal <> 0 Then
            Exit Function
        End If

        oValue = oDataRow(lIndex)

        GetFieldValue = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".GetFieldValue(" & sFieldName & ")): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Gives 0 for fields with no maximum, which includes every type other than alphanumeric and
    ''' numeric.
    ''' </summary>
    Public Function GetFieldMaxLen(ByVal sFieldName As String, ByRef lMaxLength As Long) As Integer
        GetFieldMaxLen = 1
        On Error GoTo ErrorHandler

        Dim iRetVal As Integer
        Dim lIndex As Long

        iRetVal = GetFieldIndex(sFieldName, lIndex)
        If iRetVal <> 0 Then
            Exit Function
        End If

        lMaxLength = m_oFields(lIndex).lMaxLength

        GetFieldMaxLen = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".GetFieldMaxLen): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Adds a code to a coded field's list in memory, ignoring a code already present; the field
    ''' name is compared with a plain equals here rather than the case-insensitive match of
    ''' GetFieldIndex.
    ''' </summary>
    Public Function AddCodeToSchema(ByVal sFieldName As String, ByVal sCode As String) As Integer
        AddCodeToSchema = 1

        On Error GoTo errHandler
        Dim oField As SchemaField
        Dim bFound As Boolean
        Dim i As Integer
        Dim bCodeFound As Boolean

        bFound = False
        bCodeFound = False
        ' Before a schema is loaded m_oFields is Nothing, so LBound raises and errHandler reports
        ' it.
        For i = LBound(m_oFields) To UBound(m_oFields)
            oField = m_oFields(i)
            If oField.sName = sFieldName Then
                'Make sure it's a code field
                If oField.bCoded = False Then
                    m_sLastError = "Field is not coded field: " & sFieldName
                    Exit Function
                End If
                'Make sure the code isn't already in the list before
                'trying to add it.
                If oField.lNumCodes > 0 Then
                    For k As Integer = LBound(oField.sCodes) To UBound(oField.sCodes)
                        If oField.sCodes(k) = sCode Then
                            bCodeFound = True
                            Exit For
                        End If
                    Next
                End If
                'Add if new.
                If bCodeFound = False Then
                    oField.lNumCodes = oField.lNumCodes + 1
                    ReDim Preserve oField.sCodes(oField.lNumCodes - 1)
                    oField.sCodes(oField.lNumCodes - 1) = sCode
                    ' SchemaField is a structure, so oField is a copy. Writing it back is what makes
                    ' the new code appear in m_oFields.
                    m_oFields(i) = oField
                End If
                bFound = True
                Exit For
            End If
        Next

        If bFound = False Then
            m_sLastError = "FieldName not found: " & sFieldName
            Exit Function
        End If

        AddCodeToSchema = 0
        Exit Function
errHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".AddCodeToSchema): " & Err.Number & " - " & Err.Description
    End Function

    ''' <summary>
    ''' Checks a row against the schema and stops at the first bad field, setting bValid False and
    ''' m_sLastError but still returning 0; a return of 1 means the check itself failed, as when the
    ''' row is shorter than the schema.
    ''' </summary>
    Private Function ValidateFieldsForRow(ByVal oDataRow() As Object, ByRef bValid As Boolean) As Integer
        ValidateFieldsForRow = 1
        On Error GoTo ErrorHandler

        Dim lField As Long
        Dim sCodes() As String

        bValid = True
        For lField = 0 To m_lNumFields - 1
            Select Case m_oFields(lField).eType
                Case FieldTypeEnum.FieldTypeEnum_alphanumeric, FieldTypeEnum.FieldTypeEnum_numeric, FieldTypeEnum.FieldTypeEnum_datetime, FieldTypeEnum.FieldTypeEnum_text
                    ' Nothing and the empty string both count as absent; an absent field fails
                    ' only when required, and absent fields skip the length, date and code checks.
                    If (oDataRow(lField) Is Nothing) Or (String.IsNullOrEmpty(oDataRow(lField))) Then
                        If (m_oFields(lField).bRequired = True) Then
                            m_sLastError = "Required field not present (" & m_oFields(lField).sName & ")."
                            bValid = False
                            ValidateFieldsForRow = 0
                            Exit Function
                        End If
                    Else
                        Select Case m_oFields(lField).eType
                            Case FieldTypeEnum.FieldTypeEnum_alphanumeric, FieldTypeEnum.FieldTypeEnum_numeric
                                ' Lengths are measured on the value's text, so for a numeric field
                                ' with maxlength 5 the value 123456 fails as too long; whether the
                                ' text is a number is not checked.
                                If (m_oFields(lField).lMinLength > 0) And (Len(oDataRow(lField).ToString) < m_oFields(lField).lMinLength) Then
                                    bValid = False
                                    m_sLastError = "Invalid value (too short: " & m_oFields(lField).lMinLength & ") for field (" & m_oFields(lField).sName & " = " & oDataRow(lField).ToString & ")."
                                    ValidateFieldsForRow = 0
                                    Exit Function
                                End If
                                If (m_oFields(lField).lMaxLength > 0) And (Len(oDataRow(lField).ToString) > m_oFields(lField).lMaxLength) Then
                                    bValid = False
                                    m_sLastError = "Invalid value (too long: " & m_oFields(lField).lMaxLength & ") for field (" & m_oFields(lField).sName & " = " & oDataRow(lField).ToString & ")."
                                    ValidateFieldsForRow = 0
                                    Exit Function
                                End If
                            Case FieldTypeEnum.FieldTypeEnum_datetime
                                ' Dates must pass IsDateExtra: either a form IsDate accepts or an
                                ' eight-character yyyymmdd string.
                                If (IsDateExtra(oDataRow(lField))) = False Then
                                    bValid = False
                                    m_sLastError = "Invalid value for datetime field (" & m_oFields(lField).sName & " = " & oDataRow(lField) & ")."
                                    ValidateFieldsForRow = 0
                                    Exit Function
                                End If
                            Case FieldTypeEnum.FieldTypeEnum_text
                                'Nothing to check
                            Case Else
                                m_sLastError = "Unhandled field type (" & Me.GetType.ToString & ".ValidateFieldsForRow): " & GetFieldTypeString(m_oFields(lField).eType)
                                Exit Function
                        End Select
                        ' Code checks follow the type checks; with AllowInvalidCodes False a coded
                        ' field with no codes rejects every non-empty value, and otherwise the
                        ' value's text must equal one of the codes.
                        If (m_oFields(lField).bCoded And m_bAllowInvalidCodes = False) Then
                            If m_oFields(lField).lNumCodes <= 0 Then
                                bValid = False
                                m_sLastError = "Invalid value for coded field (" & m_oFields(lField).sName & " = " & oDataRow(lField) & ")."
                                ValidateFieldsForRow = 0
                                Exit Function
                            End If
                            If m_oFields(lField).lNumCodes > 0 Then
                                sCodes = m_oFields(lField).sCodes
                                If Array.IndexOf(sCodes, oDataRow(lField).ToString) < LBound(sCodes) Then
                                    bValid = False
                                    m_sLastError = "Invalid value for coded field (" & m_oFields(lField).sName & " = " & oDataRow(lField) & ")."
                                    ValidateFieldsForRow = 0
                                    Exit Function
                                End If
                            End If
                        End If
                    End If
                ' Binary slots are never validated, even when the field is required.
                Case FieldTypeEnum.FieldTypeEnum_image, FieldTypeEnum.FieldTypeEnum_fingerprint
                    'Nothing to check
                Case Else
                    m_sLastError = "Unhandled field type (" & Me.GetType.ToString & ".ValidateFieldsForRow): " & GetFieldTypeString(m_oFields(lField).eType)
                    Exit Function
            End Select
        Next

        ValidateFieldsForRow = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".ValidateFieldsForRow): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Normalises a date string for saving and searching: a value IsDate accepts is returned
    ''' unchanged, an eight-character value is rearranged from yyyymmdd into mm/dd/yyyy when that
    ''' parses, and anything else gives the empty string. IsDate follows the current culture, and a
    ''' Nothing argument raises on Length, so callers pass a string, as SearchDB does by appending
    ''' an empty string.
    ''' </summary>
    Private Function GetDateExtra(ByVal sValue As String) As String
        Dim sCheckDate As String = ""

        GetDateExtra = ""
        If IsDate(sValue) Then
            'It's traditional mm/dd/yyyy
            GetDateExtra = sValue
        Else
            If sValue.Length = 8 Then
                'Test if it's yyyymmdd
                sCheckDate = Mid(sValue, 5, 2) & "/" & Mid(sValue, 7, 2) & "/" & Mid(sValue, 1, 4)
                If IsDate(sCheckDate) Then
                    'It's yyyymmdd
                    GetDateExtra = sCheckDate
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Same test as GetDateExtra, telling whether it would give a non-empty result.
    ''' </summary>
    Private Function IsDateExtra(ByVal sValue As String) As Boolean
        Dim sCheckDate As String = ""

        IsDateExtra = False
        If IsDate(sValue) Then
            'It's traditional mm/dd/yyyy
            IsDateExtra = True
        Else
            If sValue.Length = 8 Then
                'Test if it's yyyymmdd
                sCheckDate = Mid(sValue, 5, 2) & "/" & Mid(sValue, 7, 2) & "/" & Mid(sValue, 1, 4)
                If IsDate(sCheckDate) Then
                    'It's yyyymmdd
                    IsDateExtra = True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Each pass removes index 0, the oldest row, so 13 rows with the default cap of 10 take three
    ''' deletions; the removed rows leave the data file only when SaveXMLDB next runs.
    ''' </summary>
    Private Function TrimDBToMaxRecords() As Integer
        TrimDBToMaxRecords = 1
        On Error GoTo ErrorHandler

        'if the number of records > m_lMaxRecords then delete 
        'the oldest records until the db is <= m_lMaxRecords high
        Dim iRetVal As Integer

        Do While (m_lNumRows > m_lMaxRecords)
            iRetVal = DeleteRowByIndexLl(0)
            If (iRetVal <> 0) Then
                Exit Function
            End If
        Loop

        TrimDBToMaxRecords = 0
        Exit Function
ErrorHandler:
        m_sLastError = "Error (" & Me.GetType.ToString & ".TrimDBToMaxRecords): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Strips spaces, carriage returns, line feeds and tabs from both ends, so a value written
    ''' across indented XML, such as a newline, spaces, abc and a tab, comes back as abc.
    ''' </summary>
    Private Function TrimEx(ByVal sValue As String) As String
        Dim sTrimChars As String

        'a routine that will trim unwanted characters from the data
        sTrimChars = " " & vbCr & vbLf & vbTab
        sValue = Trim(sValue)
        ' InStr finds an empty string at position 1, so the Len test is what ends each loop once
        ' the value is used up.
        Do While InStr(sTrimChars, Left(sValue, 1)) > 0 And Len(sValue) > 0
            sValue = Mid(sValue, 2)
        Loop
        Do While InStr(sTrimChars, Right(sValue, 1)) > 0 And Len(sValue) > 0
            sValue = Mid(sValue, 1, Len(sValue) - 1)
        Loop
        TrimEx = Trim(sValue)
    End Function

    ''' <summary>
    ''' Set before Init, since the schema, data, lock and images paths are all built from it. An
    ''' empty value becomes the current folder and a missing trailing backslash is added, so data
    ''' becomes data\ and the images folder data\xmldbimages\.
    ''' </summary>
    Public Property Path() As Object
        Get
            Path = m_sPath
        End Get
        Set(ByVal value As Object)
            m_sPath = Trim(value)
            If (m_sPath = "") Then
                m_sPath = "."
            End If
            If (Right(m_sPath, 1) <> "\") Then
                m_sPath = m_sPath & "\"
            End If
            m_sImagesPath = m_sPath & "xmldbimages\"
        End Set
    End Property

    ''' <summary>
    ''' Taken relative to Path; changing it after Init leaves the loaded schema alone but redirects
    ''' SaveXMLDBSchema.
    ''' </summary>
    Public Property SchemaFileName() As Object
        Get
            SchemaFileName = m_sDBSchemaFileName
        End Get
        Set(ByVal value As Object)
            m_sDBSchemaFileName = value
        End Set
    End Property

    ''' <summary>
    ''' After Init a new name redirects SaveXMLDB, while the lock stays on the file named when the
    ''' data was loaded.
    ''' </summary>
    Public Property DBFileName() As Object
        Get
            DBFileName = m_sDBFileName
        End Get
        Set(ByVal value As Object)
            m_sDBFileName = value
        End Set
    End Property

    ''' <summary>
    ''' Converted to Long on assignment, so non-numeric input raises here; a new value takes effect
    ''' at the next insert or Init rather than at once.
    ''' </summary>
    Public Property MaxRecords() As Object
        Get
            MaxRecords = m_lMaxRecords
        End Get
        Set(ByVal value As Object)
            m_lMaxRecords = value
        End Set
    End Property

    ''' <summary>
    ''' Read only by Init, so it must be set before Init to keep or skip the folder reset.
    ''' </summary>
    Public Property InitForImages() As Object
        Get
            InitForImages = m_bInitForImages
        End Get
        Set(ByVal value As Object)
            m_bInitForImages = value
        End Set
    End Property

    ''' <summary>
    ''' Turns off the code-list checks in SetFieldValue and ValidateFieldsForRow for later calls;
    ''' rows already stored are not rechecked.
    ''' </summary>
    Public Property AllowInvalidCodes() As Object
        Get
            AllowInvalidCodes = m_bAllowInvalidCodes
        End Get
        Set(ByVal value As Object)
            m_bAllowInvalidCodes = value
        End Set
    End Property
End Class
