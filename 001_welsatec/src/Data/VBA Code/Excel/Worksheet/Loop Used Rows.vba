<ToolTipText:Loops over the rows of the used range of a worksheet>
For Each <Range:row> In <Worksheet>.UsedRange.Rows
    <cursor>
Next