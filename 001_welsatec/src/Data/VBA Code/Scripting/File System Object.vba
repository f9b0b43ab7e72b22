<ToolTipText:A FileSystemObject for drives, folders and files, bound early or late as the project chooses>
Set <Scripting.FileSystemObject:fso> = CreateObject("Scripting.FileSystemObject")
<cursor>