<ToolTipText:Today's date as a text literal, taken when the snippet is inserted>
"<eval:DateTime.Today.ToString("yyyy-MM-dd")>"<cursor>