    On Error GoTo HandleError
<top>
<bottom>
HandleExit:
    Exit <proceduretype>
HandleError:
    Debug.Print "<modulename>.<procedurename>: " & Err.Number & " " & Err.Description
    Resume HandleExit
<NoTitle>