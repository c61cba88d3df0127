''' <summary>
''' Contract for a form that shows itself inside a parent control and exchanges string key/value
''' parameters.
''' </summary>
Public Interface ITaskForm

    Sub ShowForm(ByVal parentControl As Windows.Forms.Control)

    Function GetParams() As Dictionary(Of String, String)

    Sub SetParam(ByVal params As Dictionary(Of String, String))
End Interface
