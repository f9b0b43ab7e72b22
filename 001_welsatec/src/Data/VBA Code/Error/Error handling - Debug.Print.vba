    On Error GoTo HandleError
<top>
    <cursor>
<bottom>
HandleExit:
    Exit <proceduretype>
HandleError:
    Debug.Print "<modulename>.<procedurename>: " & Err.Number & " " & Err.Description
    Resume HandleExit
<NoTitle>