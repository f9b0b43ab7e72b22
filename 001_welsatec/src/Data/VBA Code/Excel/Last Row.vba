<ToolTipText:The last used row in column A of a worksheet>
<HelpUrl:https://www.product.example/help/Last_Row.htm>
<Long:lastRow> = <Worksheet>.Cells(<Worksheet>.Rows.Count, "A").End(xlUp).Row<cursor>