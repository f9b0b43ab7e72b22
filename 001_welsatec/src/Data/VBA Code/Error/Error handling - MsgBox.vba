    On Error GoTo HandleError
<top>
<bottom>
HandleExit:
    Exit <proceduretype>
HandleError:
    MsgBox Err.Description, vbExclamation, "<procedurename>"
    Resume HandleExit
<NoTitle>