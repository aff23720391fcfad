''' <summary>
''' Exercises the record dialog through DisplayRecordByKey and DisplayRecordByIndex, each test
''' starting a DialogDriver before the Display call. The driver's timer must tick before that call
''' returns, since the asserts read what it recorded: tab titles, inputs, whether OK was enabled and
''' how many other forms appeared. It applies the test's edit, then clicks OK or Close. After the
''' call, each test reads the stored row back to see whether the edit was kept or discarded.
''' Disposing the driver stops its timer, so one test's ticks cannot reach the next test's forms.
''' </summary>
Public Class DialogTests
    ''' <summary>
    ''' Drives the record dialog that the next Display call opens: once its layout is built, it
    ''' collects the tab titles and the input controls by their Tag (the field name), lets oEdit
    ''' change them, then clicks OK or Close. A message box is counted and closed, and a dialog still
    ''' open after the click is closed, so no test is left waiting.
    ''' </summary>
    Private Class DialogDriver
        Implements IDisposable
        Public Tabs As New List(Of String)
        ''' <summary>
        ''' Keyed by each control's Tag; a field that gets no control, such as one hidden when
        ''' empty, has no key here.
        ''' </summary>
        Public Inputs As New Dictionary(Of String, Control)
        Public OKEnabled As Boolean
        Public MessageBoxes As Integer
        Private WithEvents m_oTimer As New Timer With {.Interval = 50}
        Private ReadOnly m_oEdit As Action(Of Dictionary(Of String, Control))
        Private ReadOnly m_bOK As Boolean
        ''' <summary>
        ''' Set just before the click is queued; from then on, a dialog still found open is closed
        ''' with its second menu item instead of being read again.
        ''' </summary>
        Private m_bClicked As Boolean

        Public Sub New(bOK As Boolean, Optional oEdit As Action(Of Dictionary(Of String, Control)) = Nothing)
            m_bOK = bOK
            m_oEdit = oEdit
            m_oTimer.Start()
        End Sub

        Private Sub Tick(sender As Object, e As EventArgs) Handles m_oTimer.Tick
            ' OpenForms is copied first because closing a form inside the loop would change the
            ' collection being enumerated.
            For Each oForm As Form In New ArrayList(Application.OpenForms)
                If Not TypeOf oForm Is frmDisplayRecord Then
                    MessageBoxes += 1
                    oForm.Close()
                ElseIf m_bClicked Then
                    oForm.Menu.MenuItems(1).PerformClick()
                Else
                    ' Controls(0) is taken as the tab container and each of its children as a tab
                    ' page; only controls with a Tag count as inputs.
                    For Each oTab As Control In oForm.Controls(0).Controls
                        For Each oControl As Control In oTab.Controls
                            If oControl.Tag IsNot Nothing Then Inputs(CStr(oControl.Tag)) = oControl
                        Next
                    Next
                    ' No tagged controls yet means the layout is not built; the next tick tries
                    ' again.
                    If Inputs.Count = 0 Then Continue For
                    Tabs = oForm.Controls(0).Controls.Cast(Of Control).Select(Function(t) t.Text).ToList()
                    OKEnabled = oForm.Menu.MenuItems(0).Enabled
                    ' The edit runs before the click, so an OK click submits the changed values.
                    If m_oEdit IsNot Nothing Then m_oEdit(Inputs)
                    m_bClicked = True
                    ' Clicked after this tick returns, so that the next tick can close a message box.
                    oForm.BeginInvoke(New Action(AddressOf oForm.Menu.MenuItems(If(m_bOK, 0, 1)).PerformClick))
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_oTimer.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Fourteen fields, one per row value, each reaching a layout rule: a first tab titled by its
    ''' prompt, a large input, fields hidden when empty or never displayed, a coded field, and text,
    ''' image and fingerprint fields.
    ''' </summary>
    Private Const Layout As String = "<fields>" &
        "<field name=""Id"" type=""numeric"" key=""true"" listview=""true""/>" &
        "<field name=""Face"" type=""image"" firsttab=""true"" prompt=""Face tab""/>" &
        "<field name=""Name"" type=""alphanumeric""/>" &
        "<field name=""Kind"" type=""alphanumeric"" coded=""true""><codes><code>A</code><code>B</code></codes></field>" &
        "<field name=""Address"" type=""alphanumeric"" displaylargeinput=""true""/>" &
        "<field name=""Hidden"" type=""alphanumeric"" hidedisplayviewifempty=""true""/>" &
        "<field name=""Shown"" type=""alphanumeric"" hidedisplayviewifempty=""true""/>" &
        "<field name=""Secret"" type=""alphanumeric"" displayview=""false""/>" &
        "<field name=""City"" type=""alphanumeric""/>" &
        "<field name=""Born"" type=""datetime""/>" &
        "<field name=""Notes"" type=""text""/>" &
        "<field name=""Remarks"" type=""text"" hidedisplayviewifempty=""true""/>" &
        "<field name=""Photo"" type=""image""/>" &
        "<field name=""Thumb"" type=""fingerprint""/>" &
        "</fields>"

    <Fact>
    Public Sub DisplayRecordByKey_ReadOnly_LaysTheFieldsOut_AndCloseChangesNothing()
        Dim oDB = OpenStore(Layout)
        ' Id is Nothing, so InsertRow gives it the first key, 10001. Hidden is Nothing and Remarks
        ' is empty, so both are left out of the dialog, while Shown holds a value and stays.
        Dim oRow() As Object = {Nothing, SmallPng(), "Ann", "B", "1 Long Road", Nothing, "here", "pin", "Oslo", "01/10/2024", "a" & vbLf & "b", "", SmallPng(), Nothing}
        Assert.Equal(0, oDB.InsertRow(oRow))
        Dim oBefore = CType(oRow.Clone(), Object())

        Using oDriver As New DialogDriver(False, Sub(oInputs) oInputs("Name").Text = "Bob")
            Assert.Equal(0, oDB.DisplayRecordByKey(10001, False))
            Assert.Equal(0, oDriver.MessageBoxes)
            Assert.False(oDriver.OKEnabled)
            ' The test expects the data fields to fill two tabs, Data and Data 2, with the text
            ' and image fields each on a tab named after the field.
            Assert.Equal({"Face tab", "Data", "Data 2", "Notes", "Photo"}, oDriver.Tabs)
            Dim oInputs = oDriver.Inputs
            Assert.Equal({"Face", "Id", "Name", "Kind", "Address", "Shown", "City", "Born", "Notes", "Photo"}, oInputs.Keys)
            Assert.False(oInputs("Id").Enabled)
            Assert.Equal("10001", oInputs("Id").Text)
            Assert.Equal(ComboBoxStyle.DropDownList, CType(oInputs("Kind"), ComboBox).DropDownStyle)
            ' A coded field becomes a drop-down list with a blank first entry, then its codes.
            Assert.Equal({"", "A", "B"}, CType(oInputs("Kind"), ComboBox).Items.Cast(Of String))
            Assert.Equal("B", oInputs("Kind").Text)
            Assert.True(oInputs("Address").Left < oInputs("Name").Left And oInputs("Address").Width > oInputs("Name").Width)
            Assert.Equal("a" & vbCrLf & "b", oInputs("Notes").Text)
            Assert.NotNull(CType(oInputs("Photo"), PictureBox).Image)
        End Using
        Dim oAfter() As Object = Nothing
        Assert.Equal(0, oDB.RetrieveRowByIndex(0, oAfter))
        Assert.Equal(oBefore, oAfter)
        Assert.Equal(1, oDB.DisplayRecordByKey(10002))
        Assert.Equal("Could not retrieve record by key (10002).", oDB.LastError())
    End Sub

    <Fact>
    Public Sub DisplayRecordByKey_Editable_OKUpdatesTheRecord()
        Dim oDB = Insert(OpenStore(), "Ann", "Bob")
        Dim oEdit = Sub(oInputs As Dictionary(Of String, Control))
                        oInputs("Name").Text = "Bobby"
                        oInputs("Kind").Text = "A"
                        oInputs("Born").Text = "20240110"
                        oInputs("Notes").Text = "new note"
                    End Sub
        Using oDriver As New DialogDriver(True, oEdit)
            Assert.Equal(0, oDB.DisplayRecordByKey(10002, True))
            Assert.True(oDriver.OKEnabled)
            Assert.Equal(0, oDriver.MessageBoxes)
        End Using
        Dim oRow() As Object = Nothing
        Assert.Equal(0, oDB.RetrieveRowByIndex(1, oRow))
        ' Values come back as strings, the key included; Photo stays Nothing, while the empty
        ' LVColor box gives an empty string.
        Assert.Equal(New Object() {"10002", "Bobby", "20240110", "A", "new note", Nothing, ""}, oRow)
        Assert.Equal("Ann,Bobby", Names(oDB))
    End Sub

    <Fact>
    Public Sub DisplayRecordByIndex_AnEditTheRulesRefuse_LeavesTheRecordAsItWas()
        Dim oDB = Insert(OpenStore(), "Ann")
        ' An empty Name breaks the required rule of People; the driver closes whatever form is
        ' left after the OK click.
        Using oDriver As New DialogDriver(True, Sub(oInputs) oInputs("Name").Text = "")
            Assert.Equal(1, oDB.DisplayRecordByIndex(0, True))
            Assert.Equal("Required field not present (Name).", oDB.LastError())
        End Using
        Assert.Equal("Ann", Names(oDB))
    End Sub

    <Fact>
    Public Sub DisplayRecordByIndex_OKWithAHiddenEmptyField_SavesTheEdit()
        Dim oDB = OpenStore(Layout)
        Assert.Equal(0, oDB.InsertRow(New Object() {Nothing, Nothing, "Ann", "", "", "", "", "", "", "", "", Nothing, Nothing, Nothing}))
        Using oDriver As New DialogDriver(True, Sub(oInputs) oInputs("Name").Text = "Bob")
            Assert.Equal(0, oDB.DisplayRecordByIndex(0, True))
            Assert.Equal(0, oDriver.MessageBoxes)
            Assert.False(oDriver.Inputs.ContainsKey("Hidden") Or oDriver.Inputs.ContainsKey("Remarks"))
        End Using
        Dim oRow() As Object = Nothing
        Assert.Equal(0, oDB.RetrieveRowByIndex(0, oRow))
        ' Name takes the edit, while both hidden fields keep their old values, an empty string and
        ' Nothing.
        Assert.Equal({"Bob", "", Nothing}, {oRow(2), oRow(5), oRow(11)})
    End Sub
End Class
