<include ErrorLog.bas>
    On Error GoTo HandleError
<top>
    <cursor>
<bottom>
HandleExit:
    Exit <proceduretype>
HandleError:
    LogError "<modulename>.<procedurename>", Err.Number, Err.Description
    Resume HandleExit
<NoTitle>