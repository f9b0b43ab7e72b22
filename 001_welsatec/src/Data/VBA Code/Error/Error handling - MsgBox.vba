    On Error GoTo HandleError
<top>
    <cursor>
<bottom>
HandleExit:
    Exit <proceduretype>
HandleError:
    MsgBox Err.Description, vbExclamation, "<procedurename>"
    Resume HandleExit
<NoTitle>