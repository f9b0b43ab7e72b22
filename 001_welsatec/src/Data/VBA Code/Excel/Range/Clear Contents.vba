<ToolTipText:Clears the values of a range and keeps its formats>
<Range>.ClearContents<cursor>