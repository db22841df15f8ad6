Imports Excel = Microsoft.Office.Interop.Excel

Partial Module modMain

  Public Sub PMAAldeRiopNew()

    Dim wks As Excel.Worksheet
    Dim v As Excel.Validation

    wks = AddSheet("Map", 13.57, 13.57, 13.57, 13.57, 13.57, 13.57, 8.43, 8.43, 8.43, 8.43, 8.43, 8.43)
    DV(wks, 1, 1, "Draw-As-You-Type", 1, False, 8, False)
    DV(wks, 2, 1, "Standard Height of Symbol", 1, False, 8, False)
    DV(wks, 3, 1, "Standard Width of Symbol", 1, False, 8, False)
    DV(wks, 1, 9, "On", 3, False, 8, False)
    DV(wks, 2, 9, "4", 3, False, 8, False)
    DV(wks, 3, 9, "6", 3, False, 8, False)
    With wks
      .Cells.ColumnWidth = 1.71
      .Cells.RowHeight = 12.75
      ' Labels span A:H and values span I:J, matching the 8- and 2-column spans passed to
      ' FormatBorder below.
      .Range("A1:H1").MergeCells = True
      .Range("A2:H2").MergeCells = True
      .Range("A3:H3").MergeCells = True
      .Range("I1:J1").MergeCells = True
      .Range("I2:J2").MergeCells = True
      .Range("I3:J3").MergeCells = True
    End With

    v = wks.Range("I1:J1").Validation
    With v
      ' Clear any existing rule first, because Validation.Add raises an error when the range
      ' already has validation.
      .Delete()
      ' A stop alert rejects any entry other than On or Off.
      .Add(Type:=Excel.XlDVType.xlValidateList, AlertStyle:=Excel.XlDVAlertStyle.xlValidAlertStop, Formula1:="On,Off")
    End With

    FormatBorder(wks, 1, 1, 8, 1, 44, False, False)
    FormatBorder(wks, 2, 1, 8, 1, 44, False, False)
    FormatBorder(wks, 3, 1, 8, 1, 44, False, False)

    FormatBorder(wks, 1, 9, 2, 1, 2, False, False)
    FormatBorder(wks, 2, 9, 2, 1, 2, False, False)
    FormatBorder(wks, 3, 9, 2, 1, 2, False, False)

  End Sub
End Module
