<ToolTipText:Creates a Dictionary; adds the reference to Microsoft Scripting Runtime>
<reference Scripting>
Set <Dictionary:dict> = New Scripting.Dictionary
<cursor>