' Shows one database record in a modal form and, when updates are allowed, copies edited values
' back into the caller's row. Display stores the schema fields and the row, then blocks in
' ShowDialog. Load arms a one-shot timer whose tick runs DisplayInit, which builds tab pages and
' controls from the schema through DisplayLayoutPrompt, DisplayLayoutInput and SetImageToPB. The
' OK menu finds each input again by its Tag through GetLayoutInput, writes its text into the row,
' and sets the update flag that Display hands back. Bitmaps made for picture boxes are collected
' as they are created and disposed after the dialog closes, and helpers report failure by
' returning 1 after setting m_sLastError.
Option Explicit On

Imports System.IO

Public Class frmDisplayRecord
    Inherits System.Windows.Forms.Form

    ' ** Windows Forms Designer supports only simple constructors.  
    ' ** If you need a more complex constructor, add any initialization 
    ' ** code after the call to InitializeComponent()

    Dim m_oFields As XmlRecordDatabase.SchemaField()
    ''' <summary>
    ''' Schema fields and record values are parallel arrays: the value for m_oFields(i) is
    ''' m_oDataRow(i), so every loop here indexes both by the same position and needs the row to
    ''' cover the fields' bounds.
    ''' </summary>
    Dim m_oDataRow As Object()
    Dim m_sImagesPath As String
    ''' <summary>
    ''' Gates the OK menu in DisplayInit; m_bUpdate becomes True only when mnuOK_Click finishes
    ''' copying values back.
    ''' </summary>
    Dim m_bAllowUpdate As Boolean = False
    Dim m_bUpdate As Boolean = False

    ''' <summary>
    ''' Set by any helper that returns 1; the event handlers show it in a message box.
    ''' </summary>
    Dim m_sLastError As String = String.Empty

    ''' <summary>
    ''' Grows by one slot per AddBitmapToDispose call; the count, not the array length, bounds the
    ''' loop in DisposeBitmaps.
    ''' </summary>
    Dim m_oBitmapsToDispose As Bitmap()
    Dim m_iNumBitmapsToDispose As Integer = 0

    Public Sub New()
        MyBase.New()

        ' ** This call is required by Windows Form Designer
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The caller passes the schema and row, and bUpdate tells it whether OK was used. ShowDialog
    ''' blocks until the form closes, so the disposal and flag copy below run only after mnuOK_Click
    ''' or mnuClose_Click has closed it. With bAllowUpdate False the OK menu is disabled, so bUpdate
    ''' comes back as m_bUpdate's initial False.
    ''' </summary>
    Public Sub Display(ByRef oFields As XmlRecordDatabase.SchemaField(), ByRef oDataRow As Object(), ByVal sImagesPath As String, ByVal bAllowUpdate As Boolean, ByRef bUpdate As Boolean)
        m_oFields = oFields
        ' Arrays are reference types, so OK writes straight into the caller's row array;
        ' XmlRecordDatabase hands in a copy of the stored row.
        m_oDataRow = oDataRow
        m_sImagesPath = sImagesPath
        m_bAllowUpdate = bAllowUpdate

        Me.ShowDialog()

        ' Images shown in picture boxes are released only here, once the form is closed and no
        ' control still paints them.
        Call DisposeBitmaps()

        bUpdate = m_bUpdate

    End Sub

    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click

        Call Me.Close()

    End Sub

    ''' <summary>
    ''' Layout is not built during Load; a 10 ms timer defers DisplayInit until Load has returned
    ''' and the message loop runs.
    ''' </summary>
    Private Sub frmDisplayRecord_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        TimerInit.Interval = 10
        TimerInit.Enabled = True

    End Sub

    Private Sub TimerInit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerInit.Tick
        ' ** Check and then display assign the record.

        On Error GoTo ErrorHandler

        Dim iRet As Integer

        ' Disabled first so the tick runs only once, even if the layout fails or raises an error.
        TimerInit.Enabled = False

        iRet = DisplayInit()
        If iRet <> 0 Then
            MsgBox(m_sLastError, MsgBoxStyle.OkOnly, Me.Text)
            Exit Sub
        End If

        Exit Sub

ErrorHandler:
        m_sLastError = "Error (frmDisplayRecord.TimerTick): " & CStr(Err.Number) & " - " & Err.Description
        MsgBox(m_sLastError, MsgBoxStyle.OkOnly, Me.Text)

    End Sub

    ''' <summary>
    ''' Clears the tab control and builds pages in four passes over the fields: an optional
    ''' first-tab image, a Data page of prompt and input rows that spills onto further Data pages,
    ''' one page per text field, and one page per image or fingerprint that has data. A field type
    ''' outside the listed cases aborts the whole layout with return 1. sStep names the pass reached
    ''' so the error handler can say where a runtime error happened.
    ''' </summary>
    Private Function DisplayInit() As Integer
        ' ** Initialize the value of the control according to the record field.
        ' **
        ' ** Returns:
        ' **    0 = success
        ' **    1 = error, m_sLastError will have error message

        On Error GoTo ErrorHandler

        Dim iRet As Integer

        Dim bDisplayView As Boolean
        Dim bDisplayed As Boolean
        Dim bDone As Boolean
        Dim bSet As Boolean

        Dim iTabLayout As Long

        Dim lTotalTopOffset As Long
        Dim lWidth As Long
        Dim lHeight As Long
        Dim lLeftOffset As Long
        Dim lTopOffset As Long

        Dim lTopMargin As Long = 5

        Dim lLeftPromptOffset As Long
        Dim lLeftInputOffset As Long
        Dim lWidthPrompt As Long
        Dim lLeftInputOffsetMargin As Long

        Dim iField As Integer

        Dim oField As XmlRecordDatabase.SchemaField

        Dim oControl As Control
        Dim oTabPage As TabPage

        Dim sStep As String

        sStep = "start"

        ' ** clear
        sStep = "clear"
        Me.tabLayout.Controls.Clear()

        ' ** first tab
        sStep = "firsttab"
        bDone = False
        ' At most one displayed image field flagged bFirstTab and holding data gets a page filled
        ' by a single picture box; a second such field is rejected as a schema error. Its page is
        ' added before the Data page, so it becomes the first tab.
        For iField = LBound(m_oFields) To UBound(m_oFields)

            oField = m_oFields(iField)

            bDisplayed = False

            If oField.bDisplayView And _
                oField.eType = XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_image And oField.bFirstTab Then

                If m_oDataRow(iField) IsNot Nothing Then
                    If bDone = True Then
                        m_sLastError = "Multiple firsttab fields found.  Check DB schema file."
                        Return 1
                    End If
                    bDone = True

                    oTabPage = New TabPage
                    oTabPage.Text = oField.sPrompt
                    Me.tabLayout.Controls.Add(oTabPage)

                    ' The picture box first gets the page size less 5 pixels per side;
                    ' SetImageToPB then resizes it to the bitmap's scaled size.
                    lWidth = oTabPage.Width - 10
                    lHeight = oTabPage.Height - 10
                    lLeftOffset = 5
                    lTopOffset = lTopMargin

                    sStep = "firsttabA"
                    iRet = DisplayLayoutInput(oField, oTabPage, _
                        New System.Drawing.Point(CInt(lLeftOffset), CInt(lTopOffset)), _
                        New System.Drawing.Size(CInt(lWidth), CInt(lHeight)), _
                        oControl)
                    If iRet <> 0 Then
                        Return 1
                    End If

                    If m_oDataRow(iField) IsNot Nothing Then
                        iRet = SetImageToPB(m_oDataRow(iField), CType(oControl, System.Windows.Forms.PictureBox))
                        If iRet <> 0 Then
                            Return 1
                        End If

                    End If

                End If

            End If

        Next iField

        ' **
        ' ** Tab Page 1: Primary fields
        ' **
        sStep = "add one"
        ' Example with a page 300 wide: prompts take the left third, 100; inputs start at 5 + 100
        ' + 5 = 110 and are 300 - 100 - 15 = 185 wide. Each row is 30 high and the next row starts
        ' 50 lower.
        iTabLayout = iTabLayout + 1
        oTabPage = New TabPage
        oTabPage.Text = "Data"
        Me.tabLayout.Controls.Add(oTabPage)

        lLeftPromptOffset = CLng(oTabPage.Width / 3.0)
        lWidthPrompt = CLng(oTabPage.Width - lLeftPromptOffset - 15)
        lHeight = 30
        lLeftInputOffsetMargin = 5
        lLeftInputOffset = lLeftInputOffsetMargin + lLeftPromptOffset + 5
        lTotalTopOffset = lTopMargin

        sStep = "first"
        For iField = LBound(m_oFields) To UBound(m_oFields)

            oField = m_oFields(iField)

            bDisplayed = False

            bDisplayView = oField.bDisplayView
            ' A field can hide itself when its value is Nothing or its text is empty; mnuOK_Click
            ' applies the same test so it never looks for a control that was not built.
            If oField.bHideDisplayViewIfEmpty Then
                If m_oDataRow(iField) Is Nothing Then
                    bDisplayView = False
                ElseIf System.String.IsNullOrEmpty(m_oDataRow(iField).ToString) Then
                    bDisplayView = False
                End If
            End If
            If bDisplayView Then
                Select Case oField.eType
                    Case XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_alphanumeric, _
                        XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_numeric, XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_datetime
                        ' Page break rule, with page height 200 and rows every 50 from 5: rows at
                        ' 5, 55, 105 and 155 fit since 155 + 30 is within 195, and the next, at
                        ' 205, moves to a new Data page starting at 5. A large input needs two
                        ' rows, 60 pixels; when it fits it is pulled up 8 pixels toward the row
                        ' above.
                        If oField.bDisplayLargeInput Then
                            If lTotalTopOffset + lHeight * 2 > oTabPage.Height - 5 Then
                                iTabLayout = iTabLayout + 1
                                oTabPage = New TabPage
                                oTabPage.Text = "Data " & iTabLayout.ToString
                                Me.tabLayout.Controls.Add(oTabPage)
                                lTotalTopOffset = lTopMargin
                            Else
                                lTotalTopOffset = lTotalTopOffset - 8
                            End If
                        ElseIf lTotalTopOffset + lHeight > oTabPage.Height - 5 Then
                            iTabLayout = iTabLayout + 1
                            oTabPage = New TabPage
                            oTabPage.Text = "Data " & iTabLayout.ToString
                            Me.tabLayout.Controls.Add(oTabPage)
                            lTotalTopOffset = lTopMargin
                        End If

                        iRet = DisplayLayoutPrompt(oField, oTabPage, _
                            New System.Drawing.Point(CInt(lLeftInputOffsetMargin), CInt(lTotalTopOffset)), _
                            New System.Drawing.Size(CInt(lLeftPromptOffset), CInt(lHeight)))
                        If iRet <> 0 Then
                            Return 1
                        End If

                        ' A large input sits on its own line below its prompt, from the left
                        ' margin to the right edge of the normal input column (110 + 185 - 5 = 290
                        ' wide in the 300 example); the offset advanced here plus the step at the
                        ' loop's end moves past both lines.
                        If oField.bDisplayLargeInput Then
                            lTotalTopOffset = lTotalTopOffset + lHeight
                            iRet = DisplayLayoutInput(oField, oTabPage, _
                                New System.Drawing.Point(CInt(lLeftInputOffsetMargin), CInt(lTotalTopOffset)), _
                                New System.Drawing.Size(CInt(lLeftInputOffset + lWidthPrompt - lLeftInputOffsetMargin), CInt(lHeight)), _
                                oControl)
                            If iRet <> 0 Then
                                Return 1
                            End If
                        Else
                            iRet = DisplayLayoutInput(oField, oTabPage, _
                                New System.Drawing.Point(CInt(lLeftInputOffset), CInt(lTotalTopOffset)), _
                                New System.Drawing.Size(CInt(lWidthPrompt), CInt(lHeight)), _
                                oControl)
                            If iRet <> 0 Then
                                Return 1
                            End If
                        End If
                        ' Values are shown through their ToString form, and mnuOK_Click stores
                        ' this Text back, so numbers and dates return to the row as strings.
                        If m_oDataRow(iField) Is Nothing Then
                            oControl.Text = ""
                        Else
                            oControl.Text = m_oDataRow(iField).ToString
                        End If

                        ' Key fields are shown but disabled so they cannot be edited. Focus goes
                        ' to the first editable input, and bSet stays set through the text-field
                        ' pass so later fields do not take it.
                        If oField.bKey Then
                            oControl.Enabled = False
                        Else
                            ' ** Just focus on the first one we find.
                            If Not bSet Then
                                oControl.Focus()
                                bSet = True

                            End If

                        End If

                        bDisplayed = True
                    ' Text, image and fingerprint fields are laid out in later passes; only types
                    ' outside these cases fail here.
                    Case XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_text, XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_image, _
                            XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_fingerprint

                    Case Else
                        m_sLastError = "Unhandled field type (frmDisplayRecord.DisplayInit): " & oField.sType
                        Return 1

                End Select

            End If

            ' Only rows actually placed advance the offset, so hidden fields and later-pass fields
            ' leave no gap.
            If bDisplayed Then
                lTotalTopOffset = lTotalTopOffset + lHeight + 20
            End If

        Next iField

        ' ** Full-width fields

        ' ** Reset the layout values.
        lWidth = oTabPage.Width - 10
        ' Sizes come from the last page created so far, a Data page at this point; each text field
        ' gets a page of its own titled with its prompt and filled by one multiline box.
        lHeight = oTabPage.Height - 10
        lLeftOffset = 5
        lTopOffset = lTopMargin

        sStep = "second"
        For iField = LBound(m_oFields) To UBound(m_oFields)

            oField = m_oFields(iField)

            bDisplayed = False

            bDisplayView = oField.bDisplayView
            If oField.bHideDisplayViewIfEmpty Then
                If m_oDataRow(iField) Is Nothing Then
                    bDisplayView = False
                ElseIf System.String.IsNullOrEmpty(m_oDataRow(iField).ToString) Then
                    bDisplayView = False
                End If
            End If
            If bDisplayView Then
                Select Case oField.eType
                    Case XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_text

                        iTabLayout = iTabLayout + 1

                        oTabPage = New TabPage
                        oTabPage.Text = oField.sPrompt
                        Me.tabLayout.Controls.Add(oTabPage)

                        lTotalTopOffset = lTopMargin

                        iRet = DisplayLayoutInput(oField, oTabPage, _
                            New System.Drawing.Point(CInt(lLeftOffset), CInt(lTotalTopOffset)), _
                            New System.Drawing.Size(CInt(lWidth), CInt(lHeight)), _
                            oControl)
                        If iRet <> 0 Then
                            Return 1
                        End If

                        If m_oDataRow(iField) Is Nothing Then
                            oControl.Text = ""
                        Else
                            ' Stored text goes through GetDisplayText so lone line feeds or
                            ' carriage returns show as line breaks; that normalized text is what
                            ' OK writes back.
                            oControl.Text = GetDisplayText(m_oDataRow(iField).ToString)
                        End If

                        If Not bSet Then
                            oControl.Focus()
                            bSet = True
                        End If

                        bDisplayed = True
                    Case XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_alphanumeric, XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_numeric, _
                        XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_datetime, XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_image, _
                        XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_fingerprint

                    Case Else
                        m_sLastError = "Unhandled field type (frmDisplayRecord.DisplayInit): " & oField.sType
                        Return 1

                End Select

            End If

            If bDisplayed Then
                lTotalTopOffset = lTotalTopOffset + lHeight + 5
            End If

        Next iField

        ' **
        ' ** Full page image
        ' **
        lWidth = oTabPage.Width - 10
        lHeight = oTabPage.Height - 10
        lLeftOffset = 5
        lTopOffset = lTopMargin

        sStep = "third"
        For iField = LBound(m_oFields) To UBound(m_oFields)

            oField = m_oFields(iField)

            bDisplayed = False

            ' This pass ignores bHideDisplayViewIfEmpty and instead needs a value that is not
            ' Nothing; the bFirstTab field is skipped because the first pass already showed it.
            If oField.bDisplayView And Not oField.bFirstTab Then
                If m_oDataRow(iField) IsNot Nothing Then
                    Select Case oField.eType
                        Case XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_image, XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_fingerprint

                            iTabLayout = iTabLayout + 1
                            oTabPage = New TabPage
                            oTabPage.Text = oField.sPrompt
                            Me.tabLayout.Controls.Add(oTabPage)

                            lTotalTopOffset = lTopMargin

                            sStep = "thirdA"
                            iRet = DisplayLayoutInput(oField, oTabPage, _
                                New System.Drawing.Point(CInt(lLeftOffset), CInt(lTotalTopOffset)), _
                                New System.Drawing.Size(CInt(lWidth), CInt(lHeight)), _
                                oControl)
                            If iRet <> 0 Then
                                Return 1
                            End If

                            If m_oDataRow(iField) IsNot Nothing Then
                                ' The cast holds because DisplayLayoutInput builds a PictureBox
                                ' for image and fingerprint types; SetImageToPB decodes the value
                                ' as a byte array and scales the box to fit its page.
                                iRet = SetImageToPB(m_oDataRow(iField), CType(oControl, System.Windows.Forms.PictureBox))
                                If iRet <> 0 Then
                                    Return 1
                                End If

                            End If

                            bDisplayed = True
                        Case XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_alphanumeric, _
                            XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_numeric, XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_datetime, _
                            XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_text

                        Case Else
                            m_sLastError = "Unhandled field type (frmDisplayRecord.DisplayInit): " & oField.sType
                            Return 1

                    End Select
                End If
            End If

            If bDisplayed Then
                lTotalTopOffset = lTotalTopOffset + lHeight + 5
            End If

        Next iField

        sStep = "end"

        ' ** Disable the save button if the display is not updateable
        If m_bAllowUpdate Then
            Me.mnuOK.Enabled = True
        ElseIf Not m_bAllowUpdate Then
            Me.mnuOK.Enabled = False
        End If

        Return 0

ErrorHandler:
        m_sLastError = "Error (frmDisplayRecord.DisplayInit) - " & sStep & ": " & CStr(Err.Number) & " - " & Err.Description

        Return 1

    End Function

    ''' <summary>
    ''' Adds a Label with the field's prompt at the given place and size; only input controls, not
    ''' these labels, get the field name as Tag.
    ''' </summary>
    Private Function DisplayLayoutPrompt(ByRef oField As XmlRecordDatabase.SchemaField, _
            ByRef oTabPage As TabPage, _
            ByVal oLocation As Drawing.Point, _
            ByVal oSize As Drawing.Size) As Integer
        ' ** Create the layout prompt text box.
        ' **
        ' ** Returns:
        ' **    0 = success
        ' **    1 = error, m_sLastError will have error message

        On Error GoTo ErrorHandler

        Dim oLabel As Label

        oLabel = New Label
        oLabel.Location = oLocation
        oLabel.Size = oSize
        oLabel.Text = oField.sPrompt

        oTabPage.Controls.Add(oLabel)

        Return 0

ErrorHandler:
        m_sLastError = "Error (frmDisplayRecord.DisplayLayoutPrompt): " & CStr(Err.Number) & " - " & Err.Description

        Return 1

    End Function

    ''' <summary>
    ''' Chooses the input control by field type, gives it the field name as Tag, positions and sizes
    ''' it, adds it to the page, and returns it through oControl so DisplayInit can fill it. Unknown
    ''' types return 1 before any control is added.
    ''' </summary>
    Private Function DisplayLayoutInput(ByRef oField As XmlRecordDatabase.SchemaField, _
            ByRef oTabPage As TabPage, _
            ByVal oLocation As Drawing.Point, _
            ByVal oSize As Drawing.Size, _
            ByRef oControl As Control) As Integer
        ' ** Create the layout input text box.
        ' **
        ' ** Returns:
        ' **    0 = success
        ' **    1 = error, m_sLastError will have error message

        On Error GoTo ErrorHandler

        Dim iCode As Integer
        Dim oTextBox As TextBox
        Dim oPictureBox As PictureBox
        Dim oCombo As System.Windows.Forms.ComboBox

        Select Case oField.eType
            Case XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_alphanumeric, XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_numeric
                ' Coded fields become a DropDownList combo box, which accepts only listed items: a
                ' blank entry first, then each code in order. Other fields get a TextBox that
                ' limits typing to lMaxLength characters.
                If oField.bCoded Then
                    oCombo = New Windows.Forms.ComboBox()
                    oCombo.DropDownStyle = Windows.Forms.ComboBoxStyle.DropDownList
                    oCombo.Items.Add("")
                    ' ** This fills the list with the field's codes
                    For iCode = LBound(oField.sCodes) To UBound(oField.sCodes)
                        oCombo.Items.Add(oField.sCodes(iCode))
                    Next iCode
                    oControl = oCombo
                Else
                    oTextBox = New TextBox
                    oTextBox.MaxLength = CInt(oField.lMaxLength)
                    oControl = oTextBox
                End If

            ' Dates use a plain TextBox with no length limit or format check, so the text is
            ' stored back as typed.
            Case XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_datetime
                oTextBox = New TextBox
                oControl = oTextBox

            Case XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_text

                ' Text boxes for text fields neither wrap nor hide overflow; they scroll both
                ' ways, keeping the line breaks produced by GetDisplayText.
                oTextBox = New TextBox
                oTextBox.Multiline = True
                oTextBox.WordWrap = False
                oTextBox.ScrollBars = ScrollBars.Both
                oControl = oTextBox

            Case XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_image, XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_fingerprint
                oPictureBox = New PictureBox
                ' Normal mode is replaced by StretchImage once SetImageToPB has sized the box to
                ' the image.
                oPictureBox.SizeMode = PictureBoxSizeMode.Normal

                oControl = oPictureBox

            Case Else
                m_sLastError = "Unhandled field type (frmDisplayRecord.DisplayLayoutInput): " & oField.sType

                Return 1
        End Select

        ' The field name in Tag is the only link GetLayoutInput uses to find this control again.
        oControl.Tag = oField.sName

        oControl.Size = oSize
        oControl.Location = oLocation

        oTabPage.Controls.Add(oControl)

        Return 0

ErrorHandler:
        m_sLastError = "Error (frmDisplayRecord.DisplayLayoutInput): " & CStr(Err.Number) & " - " & Err.Description

        Return 1

    End Function

    ''' <summary>
    ''' Searches the tab pages in order and returns through oControl the first control whose Tag
    ''' equals the field name, so field names must be distinct for each field to get its own control
    ''' back. Returns 1 when no page holds a match.
    ''' </summary>
    Private Function GetLayoutInput(ByRef oField As XmlRecordDatabase.SchemaField, _
        ByRef oControl As Control) As Integer
        ' ** Find the appropriate control in the layout input.
        ' **
        ' ** Returns:
        ' **    0 = success
        ' **    1 = error, m_sLastError will have error message

        On Error GoTo ErrorHandler

        Dim bFound As Boolean = False

        Dim iTab As Integer
        Dim oTabPage As TabPage
        Dim iControl As Integer

        For iTab = 0 To Me.tabLayout.Controls.Count - 1
            oTabPage = CType(Me.tabLayout.Controls(iTab), TabPage)
            For iControl = 0 To oTabPage.Controls.Count - 1
                oControl = oTabPage.Controls.Item(iControl)
                If oControl.Tag = oField.sName Then
                    bFound = True
                    Exit For
                End If
            Next iControl
            If bFound Then
                Exit For
            End If
        Next iTab

        If Not bFound Then
            m_sLastError = "Layout Input Control could not be found: " & oField.sName

            Return 1
        End If

        oControl.Tag = oField.sName

        Return 0

ErrorHandler:
        m_sLastError = "Error (frmDisplayRecord.GetLayoutInput): " & CStr(Err.Number) & " - " & Err.Description

        Return 1

    End Function

    ''' <summary>
    ''' Trims trailing spaces, then normalizes line endings for a multiline TextBox. Example: a, CR
    ''' LF, b, LF, c becomes a, CR CR LF, b, CR LF, c after the first Replace; a, CR LF, b, CR LF, c
    ''' after the second; a, CR LF LF, b, CR LF LF, c after the third; and collapsing LF LF ends
    ''' with a, CR LF, b, CR LF, c.
    ''' </summary>
    Private Function GetDisplayText(ByVal sText As String) As String
        Dim sTextNew As String

        sTextNew = RTrim(sText)

        ' ** Replace a linefeed with a carriage return and a linefeed,
        ' ** collapse doubled carriage returns,
        ' ** then expand the carriage returns again
        sTextNew = Replace(sTextNew, ControlChars.Lf, ControlChars.CrLf)

        sTextNew = Replace(sTextNew, ControlChars.Cr & ControlChars.Cr, ControlChars.Cr)
        sTextNew = Replace(sTextNew, ControlChars.Cr, ControlChars.CrLf)

        ' ** and now any duplicated linefeeds
        sTextNew = Replace(sTextNew, ControlChars.Lf & ControlChars.Lf, ControlChars.Lf)

        Return sTextNew

    End Function

    ''' <summary>
    ''' Decodes the bytes as a Bitmap and sizes the picture box to fit its parent page while keeping
    ''' the aspect ratio. Example: parent 400 wide and 300 high, bitmap 800 by 400: the height ratio
    ''' 300 / 400 = 0.75 would give 600 wide, too wide, so the ratio becomes 400 / 800 = 0.5 and the
    ''' box is 400 by 200. Bytes that are not a readable image raise an error caught below.
    ''' </summary>
    Private Function SetImageToPB(ByRef oImage As Byte(), ByRef oPB As PictureBox) As Integer
        ' ** Take a byte array and put as an image into the ojbect control.
        ' **
        ' ** Returns:
        ' **    0 = success
        ' **    1 = error, m_sLastError will have error message

        On Error GoTo ErrorHandler

        Dim lHeightPB As Long
        Dim lWidthPB As Long
        Dim dRatio As Double

        Dim oBMP As Bitmap

        Dim oMemoryStream As Stream

        oMemoryStream = New MemoryStream(oImage)
        oBMP = New Bitmap(oMemoryStream)

        ' ** Get size of the picturebox's parent
        lHeightPB = oPB.Parent.Height
        lWidthPB = oPB.Parent.Width
        dRatio = lHeightPB / oBMP.Height

        If oBMP.Width * dRatio > lWidthPB Then
            dRatio = lWidthPB / oBMP.Width

            If oBMP.Height * dRatio > lHeightPB Then
                m_sLastError = "Error trying to scale the image"
                Return 1
            End If

        End If

        oPB.Height = CInt(oBMP.Height * dRatio)
        oPB.Width = CInt(oBMP.Width * dRatio)
        ' The box sits 5 pixels from the top and is centered using the form's width, not the
        ' page's.
        oPB.Top = 5
        oPB.Left = CInt(((Me.Width) - oPB.Width) / 2)

        ' StretchImage draws the bitmap at the box's scaled size. The bitmap stays in use by the
        ' box, so it is recorded for disposal after the dialog closes, and the MemoryStream is
        ' left open as a Bitmap read from a stream needs it for its lifetime.
        oPB.SizeMode = PictureBoxSizeMode.StretchImage
        oPB.Image = oBMP
        Call AddBitmapToDispose(oBMP)
        oPB = Nothing

        Return 0

ErrorHandler:
        m_sLastError = "Error (frmDisplayRecord.SetImageToPB): " & CStr(Err.Number) & " - " & Err.Description

        Return 1

    End Function

    ''' <summary>
    ''' Creates or overwrites sFileName and writes the whole byte array; any I/O error returns 1
    ''' with the file name in m_sLastError.
    ''' </summary>
    Private Function WriteFile(ByVal sFileName As String, ByRef oFileContents() As Byte) As Integer
        ' ** Write file out to disk
        ' **
        ' ** Returns:
        ' **    0 = success
        ' **    1 = error, m_sLastError will have error message

        On Error GoTo ErrorHandler

        Dim writer As FileStream

        writer = New FileStream(sFileName, FileMode.Create, FileAccess.Write)
        writer.Write(oFileContents, 0, oFileContents.Length)
        writer.Flush()
        writer.Close()

        Return 0

ErrorHandler:
        m_sLastError = "Error (frmDisplayRecord.WriteFile) - " & sFileName & ": " & CStr(Err.Number) & " - " & Err.Description

        Return 1

    End Function

    ''' <summary>
    ''' Walks the fields in DisplayInit's order and, for each shown alphanumeric, numeric, datetime
    ''' or text field, stores its control's Text into the row, so disabled key fields are copied
    ''' back unchanged. A failed lookup shows a message and leaves the form open without setting
    ''' m_bUpdate, though fields before it are already overwritten in the row.
    ''' </summary>
    Private Sub mnuOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOK.Click
        ' ** Copy the edited values from the input controls back into the record.

        On Error GoTo ErrorHandler

        Dim iRet As Integer

        Dim iField As Integer
        Dim oField As XmlRecordDatabase.SchemaField
        Dim oControl As Control

        For iField = LBound(m_oFields) To UBound(m_oFields)

            oField = m_oFields(iField)

            ' Text fields are read back as shown, after GetDisplayText; image and fingerprint
            ' fields, and fields that DisplayInit hid because they were empty, are never written back.
            If oField.bDisplayView And Not (oField.bHideDisplayViewIfEmpty AndAlso (m_oDataRow(iField) Is Nothing OrElse m_oDataRow(iField).ToString = "")) Then
                Select Case oField.eType
                    Case XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_alphanumeric, XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_numeric, _
                            XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_datetime, XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_text
                        iRet = GetLayoutInput(oField, oControl)
                        If iRet <> 0 Then
                            MsgBox(m_sLastError, MsgBoxStyle.OkOnly, Me.Text)
                            Exit Sub
                        End If

                        m_oDataRow(iField) = oControl.Text

                    Case XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_image, XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_fingerprint

                    Case Else
                        m_sLastError = "Unhandled field type (frmDisplayRecord.mnuOK_Click): " & oField.sType
                        Exit Sub
                End Select
            End If

        Next iField

        m_bUpdate = True
        ' ** All done
        Call Me.Close()

        Exit Sub

ErrorHandler:
        m_sLastError = "Error (frmDisplayRecord.mnuOK_Click): " & CStr(Err.Number) & " - " & Err.Description
        MsgBox(m_sLastError, MsgBoxStyle.OkOnly, Me.Text)

    End Sub

    ''' <summary>
    ''' ReDim Preserve grows the array to exactly one slot per bitmap: with a count of 0 it makes
    ''' index 0, stores the bitmap there, and the count becomes 1.
    ''' </summary>
    Private Sub AddBitmapToDispose(ByRef oBMP As Bitmap)
        ReDim Preserve m_oBitmapsToDispose(m_iNumBitmapsToDispose)
        m_oBitmapsToDispose(m_iNumBitmapsToDispose) = oBMP
        m_iNumBitmapsToDispose = m_iNumBitmapsToDispose + 1
    End Sub

    ''' <summary>
    ''' Disposes each recorded bitmap and clears its slot; Display calls this only after ShowDialog
    ''' returns.
    ''' </summary>
    Private Sub DisposeBitmaps()
        Dim i As Integer
        For i = 0 To m_iNumBitmapsToDispose - 1
            m_oBitmapsToDispose(i).Dispose()
            m_oBitmapsToDispose(i) = Nothing
        Next
    End Sub
End Class
