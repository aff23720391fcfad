''' <summary>
''' Lists the records of the store in the folder given as the first argument (schema.xml and
''' data.xml); activating a row opens the record dialog, and an edit made there is saved.
''' </summary>
Public Class ExampleForm
    Inherits Form

    Private ReadOnly m_oDB As New XmlRecordDatabase
    Private WithEvents m_oList As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}

    Public Shared Sub Main(ByVal sArgs() As String)
        Application.Run(New ExampleForm(IO.Path.GetFullPath(If(sArgs.Length > 0, sArgs(0), "."))))
    End Sub

    Public Sub New(ByVal sFolder As String)
        Text = "XmlRecordStore example"
        Width = 480
        Controls.Add(m_oList)
        m_oDB.Path = sFolder
        m_oDB.SchemaFileName = "schema.xml"
        m_oDB.DBFileName = "data.xml"
        If Check(m_oDB.Init()) Then Check(m_oDB.FillListView(m_oList))
    End Sub

    ''' <summary>
    ''' Shows LastError when a call failed.
    ''' </summary>
    Private Function Check(ByVal iRetVal As Integer) As Boolean
        If iRetVal <> 0 Then MsgBox(m_oDB.LastError(), MsgBoxStyle.Exclamation, Text)
        Return iRetVal = 0
    End Function

    Private Sub m_oList_ItemActivate(ByVal sender As Object, ByVal e As EventArgs) Handles m_oList.ItemActivate
        Dim lKey As Long = CLng(m_oList.SelectedItems(0).Text)
        If Check(m_oDB.DisplayRecordByKey(lKey, True)) AndAlso Check(m_oDB.SaveXMLDB()) Then
            Check(m_oDB.FillListView(m_oList))
        End If
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        Check(m_oDB.Uninit())
        MyBase.OnFormClosed(e)
    End Sub
End Class
