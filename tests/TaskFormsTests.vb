Imports AUTS_SeviceControler
Imports UTS_Core.UTSModule.Service
Imports Xunit

Public Class TaskFormsTests
    ''' <summary>
    ''' Implements ITaskForm without any window: ShowForm does nothing and GetParams hands back
    ''' whatever dictionary SetParam last stored, so parameters can be read back directly.
    ''' </summary>
    Private Class FakeTaskForm
        Implements ITaskForm

        Public Params As New Dictionary(Of String, String)

        Public Sub ShowForm(parentControl As Windows.Forms.Control) Implements ITaskForm.ShowForm
        End Sub

        Public Function GetParams() As Dictionary(Of String, String) Implements ITaskForm.GetParams
            Return Params
        End Function

        Public Sub SetParam(params As Dictionary(Of String, String)) Implements ITaskForm.SetParam
            Me.Params = params
        End Sub
    End Class

    <Fact>
    Public Sub FormsAndStatusesStaySideBySide()
        Dim tasks As New TaskForms
        tasks.Add(New FakeTaskForm)
        tasks.Add(New FakeTaskForm)
        ' Only the second entry gets parameters and a status, so the two entries can be told apart
        ' after the first is removed.
        tasks.SetParams(1, New Dictionary(Of String, String) From {{"Name", "second"}})
        tasks.SetStatus(1, ServiceTask.ServiceTaskStatusEnum.Running)
        ' An entry whose status was never set is expected to read back as Idle.
        Assert.Equal(ServiceTask.ServiceTaskStatusEnum.Idle, tasks.GetStatus(0))

        ' Removing index 0 must shift forms and statuses together, so the second entry's "second"
        ' parameter and Running status both move to index 0.
        tasks.RemoveAt(0)

        Assert.Equal("second", tasks.GetParams(0)("Name"))
        Assert.Equal(ServiceTask.ServiceTaskStatusEnum.Running, tasks.GetStatus(0))
        tasks.Clear()
        ' After Clear no index exists, so reading status 0 must throw ArgumentOutOfRangeException
        ' or a type derived from it.
        Assert.ThrowsAny(Of ArgumentOutOfRangeException)(Function() tasks.GetStatus(0))
    End Sub
End Class
