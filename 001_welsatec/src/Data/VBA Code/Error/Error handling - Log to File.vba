<include ErrorLog.bas>
    On Error GoTo HandleError
<top>
<bottom>
HandleExit:
    Exit <proceduretype>
HandleError:
    LogError "<modulename>.<procedurename>", Err.Number, Err.Description
    Resume HandleExit
<NoTitle>