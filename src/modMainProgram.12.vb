' Adds a fixed set of default lookup lists to a lookup DataSet when they are missing, and loads
' table relation definitions from XML into a shared collection. CheckDefaultLookups looks for each
' list by its description in LOOKUPLIST. It adds any list that is absent, together with one
' UNKNOWNSTATE row and its ITEM rows, all tied together by LOOKUPLIST_Id. It saves the DataSet to
' IDLookups.xml, passing a copy taken before any change, only when at least one list was added.
' LoadTableRelations reads TableRelation.xml against an inline schema and adds one relation object
' per TableRelation row to the collection that AllBeltadorTableRelations returns; if the file is
' absent it creates an empty one of that shape instead. System.IO supplies the StringReader used
' to feed that schema.
Imports System.IO

Partial Public Module modMainProgram
    ''' <summary>
    ''' Takes the DataSet by reference and adds rows to it directly, so the caller sees every
    ''' addition even if the later save fails. It starts by taking a full Copy of the DataSet before
    ''' any block runs, so that copy holds the state as loaded and is what gets passed as the backup
    ''' on save. Each block below follows the same order: check the description, add the list row,
    ''' read its key, add the unknown state row, then add the item rows that point at that key.
    ''' </summary>
    Private Sub CheckDefaultLookups(ByRef dsLookups As DataSet)


        '**********************************************
        'This is just to help during development...
        '**********************************************
        Dim Modified As Boolean = False
        ' Reused for both the LOOKUPLIST row and every ITEM row in a block; each NewRow call
        ' replaces the reference, and earlier rows stay in their tables because they were already
        ' added.
        Dim ItemRow As DataRow
        ' Holds the key of the list row just added in the current block; every UNKNOWNSTATE and
        ' ITEM row in that block copies it as its link back to the list.
        Dim LookupId As String
        ' One unknown state row is created per newly added list, never more.
        Dim ManagerRow As DataRow

        'Get the default dataset for backup purposes
        Dim BackupDataSet As DataSet = dsLookups.Copy()

        ' Serves both as the text stored in the new list row and as the search key. It is wrapped
        ' in single quotes inside the filter expression, so a description containing a single
        ' quote would break the Select call.
        Dim Desc As String

        '**************************************************************************************************
        'Operating Mode
        '**************************************************************************************************

        Desc = "Operating Mode"
        ' DataTable.Select returns the array of rows whose description matches exactly, and Count
        ' gives its length. Any nonzero result skips the whole block. An existing "Operating Mode"
        ' list therefore never gets missing items or a missing unknown state filled in, and a list
        ' that appears twice is left as it is.
        Dim Count As Integer = (From OpMode In dsLookups.Tables("LOOKUPLIST").Select(String.Format("description='{0}'", Desc)) Select OpMode).Count

        If Count = 0 Then
            ' Records that the DataSet now differs from the backup copy, so the save at the end
            ' runs.
            Modified = True
            ItemRow = dsLookups.Tables("LOOKUPLIST").NewRow
            ItemRow.SetField(Of String)("description", Desc)
            dsLookups.Tables("LOOKUPLIST").Rows.Add(ItemRow)
            ' The new row is committed before its key is read. This code never assigns
            ' LOOKUPLIST_Id, so the table itself must fill that column once the row is added;
            ' otherwise the read below yields no usable key.
            dsLookups.Tables("LOOKUPLIST").AcceptChanges()
            ' The key is converted implicitly to String here and assigned back the same way to the
            ' child rows' LOOKUPLIST_Id columns.
            LookupId = ItemRow("LOOKUPLIST_Id")

            ' The unknown state row takes its colours from Color.ToArgb, which gives signed ARGB
            ' integers. The ITEM rows below instead write their colours as literal numeric
            ' strings.
            ManagerRow = dsLookups.Tables("UNKNOWNSTATE").NewRow
            ManagerRow("display") = "Default Unknown State"
            ManagerRow("spanish") = "Estado Desconocido"

            ManagerRow("forecolor") = Color.Black.ToArgb
            ManagerRow("backcolor") = Color.FromKnownColor(KnownColor.Control).ToArgb
            ManagerRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("UNKNOWNSTATE").Rows.Add(ManagerRow)
            ' Commits every table in the DataSet, including ITEM rows that earlier blocks added
            ' but never committed themselves.
            dsLookups.AcceptChanges()

            ' Each ITEM row carries a numeric code in value, English text in display, and a
            ' spanish column that repeats the English text with a "* " prefix. It also carries a
            ' colour pair and the list key. This list gets codes 0 to 3, each with the same colour
            ' pair.
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 0
            ItemRow("display") = "N/A"
            ItemRow("spanish") = "* N/A"
            ItemRow("forecolor") = "-16777216"
            ItemRow("backcolor") = "-986896"
            ItemRow("LOOKUPLIST_Id") = LookupId
            ' Only Rows.Add is called for these items; they stay in the Added state until a later
            ' AcceptChanges, made by a following block that adds a new list, commits them.
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 1
            ItemRow("display") = "Auto"
            ItemRow("spanish") = "* Auto"
            ItemRow("forecolor") = "-16777216"
            ItemRow("backcolor") = "-986896"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 2
            ItemRow("display") = "Manual"
            ItemRow("spanish") = "* Manual"
            ItemRow("forecolor") = "-16777216"
            ItemRow("backcolor") = "-986896"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 3
            ItemRow("display") = "Service"
            ItemRow("spanish") = "* Service"
            ItemRow("forecolor") = "-16777216"
            ItemRow("backcolor") = "-986896"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)

        End If

        '**************************************************************************************************
        'Messages
        '**************************************************************************************************
        Desc = "Messages"
        ' This list, like "Completion Code" and "Calibration Tool Select" below, gets only its
        ' list row and unknown state row, with no ITEM rows.
        Count = (From Dat In dsLookups.Tables("LOOKUPLIST").Select(String.Format("description='{0}'", Desc)) Select Dat).Count

        If Count = 0 Then
            Modified = True
            ItemRow = dsLookups.Tables("LOOKUPLIST").NewRow
            ItemRow.SetField(Of String)("description", Desc)
            dsLookups.Tables("LOOKUPLIST").Rows.Add(ItemRow)
            dsLookups.Tables("LOOKUPLIST").AcceptChanges()
            LookupId = ItemRow("LOOKUPLIST_Id")

            ManagerRow = dsLookups.Tables("UNKNOWNSTATE").NewRow
            ManagerRow("display") = "Default Unknown State"
            ManagerRow("spanish") = "Estado Desconocido"

            ManagerRow("forecolor") = Color.Black.ToArgb
            ManagerRow("backcolor") = Color.FromKnownColor(KnownColor.Control).ToArgb
            ManagerRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("UNKNOWNSTATE").Rows.Add(ManagerRow)
            dsLookups.AcceptChanges()
        End If

        '#11: Completion Code Lookup
        Desc = "Completion Code"
        ' Same pattern as "Messages": a list row and an unknown state row only.
        Count = (From Dat In dsLookups.Tables("LOOKUPLIST").Select(String.Format("description='{0}'", Desc)) Select Dat).Count

        If Count = 0 Then
            Modified = True
            ItemRow = dsLookups.Tables("LOOKUPLIST").NewRow
            ItemRow.SetField(Of String)("description", Desc)
            dsLookups.Tables("LOOKUPLIST").Rows.Add(ItemRow)
            dsLookups.Tables("LOOKUPLIST").AcceptChanges()
            LookupId = ItemRow("LOOKUPLIST_Id")

            ManagerRow = dsLookups.Tables("UNKNOWNSTATE").NewRow
            ManagerRow("display") = "Default Unknown State"
            ManagerRow("spanish") = "Estado Desconocido"

            ManagerRow("forecolor") = Color.Black.ToArgb
            ManagerRow("backcolor") = Color.FromKnownColor(KnownColor.Control).ToArgb
            ManagerRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("UNKNOWNSTATE").Rows.Add(ManagerRow)
            dsLookups.AcceptChanges()

        End If

        '#10007: Generic Step Numbers
        Desc = "Generic Step Numbers"
        ' The step codes are not contiguous. Codes 0 and 1 sit at the start and 98 and 99 at the
        ' end, so code that reads them must look each one up by value rather than by position.
        Count = (From St In dsLookups.Tables("LOOKUPLIST").Select(String.Format("description='{0}'", Desc)) Select St).Count
        If Count = 0 Then
            Modified = True
            ItemRow = dsLookups.Tables("LOOKUPLIST").NewRow
            ItemRow.SetField(Of String)("description", Desc)
            dsLookups.Tables("LOOKUPLIST").Rows.Add(ItemRow)
            dsLookups.Tables("LOOKUPLIST").AcceptChanges()
            LookupId = ItemRow("LOOKUPLIST_Id")

            ManagerRow = dsLookups.Tables("UNKNOWNSTATE").NewRow
            ManagerRow("display") = "Default Unknown State"
            ManagerRow("spanish") = "Estado Desconocido"

            ManagerRow("forecolor") = Color.Black.ToArgb
            ManagerRow("backcolor") = Color.FromKnownColor(KnownColor.Control).ToArgb
            ManagerRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("UNKNOWNSTATE").Rows.Add(ManagerRow)
            dsLookups.AcceptChanges()

            ' All four items share the same colour pair as the operating mode items.
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 0
            ItemRow("display") = "Waiting for Configuration"
            ItemRow("spanish") = "* Waiting for Configuration"
            ItemRow("forecolor") = "-16777216"
            ItemRow("backcolor") = "-986896"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 1
            ItemRow("display") = "Waiting for Operator Start"
            ItemRow("spanish") = "* Waiting for Operator Start"
            ItemRow("forecolor") = "-16777216"
            ItemRow("backcolor") = "-986896"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 98
            ItemRow("display") = "Error Hold Step"
            ItemRow("spanish") = "* Error Hold Step"
            ItemRow("forecolor") = "-16777216"
            ItemRow("backcolor") = "-986896"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 99
            ItemRow("display") = "Sequence Reset"
            ItemRow("spanish") = "* Sequence Reset"
            ItemRow("forecolor") = "-16777216"
            ItemRow("backcolor") = "-986896"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)

        End If


        '#10008: Generic Fluid Fill Config
        Desc = "Generic Fluid Fill Config"
        ' Adds two fill modes to a new list; there is no item with code 0.
        Count = (From St In dsLookups.Tables("LOOKUPLIST").Select(String.Format("description='{0}'", Desc)) Select St).Count
        If Count = 0 Then
            Modified = True
            ItemRow = dsLookups.Tables("LOOKUPLIST").NewRow
            ItemRow.SetField(Of String)("description", Desc)
            dsLookups.Tables("LOOKUPLIST").Rows.Add(ItemRow)
            dsLookups.Tables("LOOKUPLIST").AcceptChanges()
            LookupId = ItemRow("LOOKUPLIST_Id")

            ManagerRow = dsLookups.Tables("UNKNOWNSTATE").NewRow
            ManagerRow("display") = "Default Unknown State"
            ManagerRow("spanish") = "Estado Desconocido"

            ManagerRow("forecolor") = Color.Black.ToArgb
            ManagerRow("backcolor") = Color.FromKnownColor(KnownColor.Control).ToArgb
            ManagerRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("UNKNOWNSTATE").Rows.Add(ManagerRow)
            dsLookups.AcceptChanges()

            ItemRow = dsLookups.Tables("ITEM").NewRow
            ' Code 2 is added before code 1, so anything that lists ITEM rows in insertion order
            ' shows "Volume Fill" first.
            ItemRow("value") = 2  ' volume fill
            ItemRow("display") = "Volume Fill"
            ItemRow("spanish") = "* Volume Fill"
            ItemRow("forecolor") = "-16777216"
            ItemRow("backcolor") = "-986896"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)

            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 1  ' Pressure Fill
            ItemRow("display") = "Pressure Fill"
            ItemRow("spanish") = "* Pressure Fill"
            ItemRow("forecolor") = "-16777216"
            ItemRow("backcolor") = "-986896"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)


        End If


        '#10009: Calibration Tool Select
        Desc = "Calibration Tool Select"
        ' Adds only the list and its unknown state, with no ITEM rows.
        Count = (From St In dsLookups.Tables("LOOKUPLIST").Select(String.Format("description='{0}'", Desc)) Select St).Count
        If Count = 0 Then
            Modified = True
            ItemRow = dsLookups.Tables("LOOKUPLIST").NewRow
            ItemRow.SetField(Of String)("description", Desc)
            dsLookups.Tables("LOOKUPLIST").Rows.Add(ItemRow)
            dsLookups.Tables("LOOKUPLIST").AcceptChanges()
            LookupId = ItemRow("LOOKUPLIST_Id")

            ManagerRow = dsLookups.Tables("UNKNOWNSTATE").NewRow
            ManagerRow("display") = "Default Unknown State"
            ManagerRow("spanish") = "Estado Desconocido"

            ManagerRow("forecolor") = Color.Black.ToArgb
            ManagerRow("backcolor") = Color.FromKnownColor(KnownColor.Control).ToArgb
            ManagerRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("UNKNOWNSTATE").Rows.Add(ManagerRow)
            dsLookups.AcceptChanges()
        End If


        '#10011: Enable or Disable Feature
        Desc = "Enables"
        ' The stored description is "Enables", not the longer heading text, and later lookups for
        ' this list must match it exactly. The codes are 1 for enable and 2 for disable, with no
        ' code 0.
        Count = (From St In dsLookups.Tables("LOOKUPLIST").Select(String.Format("description='{0}'", Desc)) Select St).Count
        If Count = 0 Then
            Modified = True
            ItemRow = dsLookups.Tables("LOOKUPLIST").NewRow
            ItemRow.SetField(Of String)("description", Desc)
            dsLookups.Tables("LOOKUPLIST").Rows.Add(ItemRow)
            dsLookups.Tables("LOOKUPLIST").AcceptChanges()
            LookupId = ItemRow("LOOKUPLIST_Id")

            ManagerRow = dsLookups.Tables("UNKNOWNSTATE").NewRow
            ManagerRow("display") = "Default Unknown State"
            ManagerRow("spanish") = "Estado Desconocido"
            ManagerRow("forecolor") = Color.Black.ToArgb
            ManagerRow("backcolor") = Color.FromKnownColor(KnownColor.Control).ToArgb
            ManagerRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("UNKNOWNSTATE").Rows.Add(ManagerRow)
            dsLookups.AcceptChanges()

            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 1
            ItemRow("display") = "Enable"
            ItemRow("spanish") = "* Enable"
            ItemRow("forecolor") = "-16777216"
            ItemRow("backcolor") = "-986896"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 2
            ItemRow("display") = "Disable"
            ItemRow("spanish") = "* Disable"
            ItemRow("forecolor") = "-16777216"
            ItemRow("backcolor") = "-986896"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)

        End If

        '#10012: Leak Locations
        Desc = "Leak Locations"
        ' Item texts here are generic numbered placeholders, with codes 1 and 2.
        Count = (From St In dsLookups.Tables("LOOKUPLIST").Select(String.Format("description='{0}'", Desc)) Select St).Count
        If Count = 0 Then
            Modified = True
            ItemRow = dsLookups.Tables("LOOKUPLIST").NewRow
            ItemRow.SetField(Of String)("description", Desc)
            dsLookups.Tables("LOOKUPLIST").Rows.Add(ItemRow)
            dsLookups.Tables("LOOKUPLIST").AcceptChanges()
            LookupId = ItemRow("LOOKUPLIST_Id")

            ManagerRow = dsLookups.Tables("UNKNOWNSTATE").NewRow
            ManagerRow("display") = "Default Unknown State"
            ManagerRow("spanish") = "Estado Desconocido"
            ManagerRow("forecolor") = Color.Black.ToArgb
            ManagerRow("backcolor") = Color.FromKnownColor(KnownColor.Control).ToArgb
            ManagerRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("UNKNOWNSTATE").Rows.Add(ManagerRow)
            dsLookups.AcceptChanges()

            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 1
            ItemRow("display") = "Location 1"
            ItemRow("spanish") = "* Location 1"
            ItemRow("forecolor") = "-16777216"
            ItemRow("backcolor") = "-986896"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 2
            ItemRow("display") = "Location 2"
            ItemRow("spanish") = "* Location 2"
            ItemRow("forecolor") = "-16777216"
            ItemRow("backcolor") = "-986896"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)

        End If

        '#10013: Leak Descriptions
        Desc = "Leak Descriptions"
        ' Same shape as "Leak Locations": two placeholder items, with codes 1 and 2.
        Count = (From St In dsLookups.Tables("LOOKUPLIST").Select(String.Format("description='{0}'", Desc)) Select St).Count
        If Count = 0 Then
            Modified = True
            ItemRow = dsLookups.Tables("LOOKUPLIST").NewRow
            ItemRow.SetField(Of String)("description", Desc)
            dsLookups.Tables("LOOKUPLIST").Rows.Add(ItemRow)
            dsLookups.Tables("LOOKUPLIST").AcceptChanges()
            LookupId = ItemRow("LOOKUPLIST_Id")

            ManagerRow = dsLookups.Tables("UNKNOWNSTATE").NewRow
            ManagerRow("display") = "Default Unknown State"
            ManagerRow("spanish") = "Estado Desconocido"
            ManagerRow("forecolor") = Color.Black.ToArgb
            ManagerRow("backcolor") = Color.FromKnownColor(KnownColor.Control).ToArgb
            ManagerRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("UNKNOWNSTATE").Rows.Add(ManagerRow)
            dsLookups.AcceptChanges()

            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 1
            ItemRow("display") = "Desc 1"
            ItemRow("spanish") = "* Desc 1"
            ItemRow("forecolor") = "-16777216"
            ItemRow("backcolor") = "-986896"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 2
            ItemRow("display") = "Desc 2"
            ItemRow("spanish") = "* Desc 2"
            ItemRow("forecolor") = "-16777216"
            ItemRow("backcolor") = "-986896"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)

        End If

        '#10018	Analog Device Status
        Desc = "Analog Device Status"
        ' Unlike the earlier lists, these items use a different foreground value and two
        ' background values. Codes 1 and 3 share one background and code 2 uses the other. The
        ' spanish text for code 2 differs from its display text only in letter case.
        Count = (From DS In dsLookups.Tables("LOOKUPLIST").Select(String.Format("description='{0}'", Desc)) Select DS).Count
        If Count = 0 Then
            Modified = True
            ItemRow = dsLookups.Tables("LOOKUPLIST").NewRow
            ItemRow.SetField(Of String)("description", Desc)
            dsLookups.Tables("LOOKUPLIST").Rows.Add(ItemRow)
            dsLookups.Tables("LOOKUPLIST").AcceptChanges()
            LookupId = ItemRow("LOOKUPLIST_Id")

            ManagerRow = dsLookups.Tables("UNKNOWNSTATE").NewRow
            ManagerRow("display") = "Default Unknown State"
            ManagerRow("spanish") = "Estado Desconocido"
            ManagerRow("forecolor") = Color.Black.ToArgb
            ManagerRow("backcolor") = Color.FromKnownColor(KnownColor.Control).ToArgb
            ManagerRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("UNKNOWNSTATE").Rows.Add(ManagerRow)
            dsLookups.AcceptChanges()

            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 1
            ItemRow("display") = "Fail Low"
            ItemRow("spanish") = "* Fail Low"
            ItemRow("forecolor") = "-1"
            ItemRow("backcolor") = "-4179669"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 2
            ItemRow("display") = "Signal Good"
            ItemRow("spanish") = "* signal Good"
            ItemRow("forecolor") = "-1"
            ItemRow("backcolor") = "-14242208"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 3
            ItemRow("display") = "Fail High"
            ItemRow("spanish") = "* Fail High"
            ItemRow("forecolor") = "-1"
            ItemRow("backcolor") = "-4179669"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
        End If

        '#10019	RA7Message
        Desc = "RA7Message"
        ' This list has the most items. Codes 0 and 10 to 17 share one background value, and codes
        ' 1 to 4 share another. Every item here uses the same foreground value as the analog
        ' status list.
        Count = (From DS In dsLookups.Tables("LOOKUPLIST").Select(String.Format("description='{0}'", Desc)) Select DS).Count
        If Count = 0 Then
            Modified = True
            ItemRow = dsLookups.Tables("LOOKUPLIST").NewRow
            ItemRow.SetField(Of String)("description", Desc)
            dsLookups.Tables("LOOKUPLIST").Rows.Add(ItemRow)
            dsLookups.Tables("LOOKUPLIST").AcceptChanges()
            LookupId = ItemRow("LOOKUPLIST_Id")

            ManagerRow = dsLookups.Tables("UNKNOWNSTATE").NewRow
            ManagerRow("display") = "Default Unknown State"
            ManagerRow("spanish") = "Estado Desconocido"
            ManagerRow("forecolor") = Color.Black.ToArgb
            ManagerRow("backcolor") = Color.FromKnownColor(KnownColor.Control).ToArgb
            ManagerRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("UNKNOWNSTATE").Rows.Add(ManagerRow)
            dsLookups.AcceptChanges()

            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 0
            ItemRow("display") = "Action Required"
            ItemRow("spanish") = "* Action Required"
            ItemRow("forecolor") = "-1"
            ItemRow("backcolor") = "-4179669"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 1
            ItemRow("display") = "System Ok"
            ItemRow("spanish") = "* System Ok"
            ItemRow("forecolor") = "-1"
            ItemRow("backcolor") = "-13350562"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 2
            ItemRow("display") = "Initial Warm Up"
            ItemRow("spanish") = "* Initial Warm Up"
            ItemRow("forecolor") = "-1"
            ItemRow("backcolor") = "-13350562"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 3
            ItemRow("display") = "System Heating"
            ItemRow("spanish") = "* System Heating"
            ItemRow("forecolor") = "-1"
            ItemRow("backcolor") = "-13350562"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 4
            ItemRow("display") = "Stand By"
            ItemRow("spanish") = "* Stand By"
            ItemRow("forecolor") = "-1"
            ItemRow("backcolor") = "-13350562"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ' Codes jump from 4 to 10, so the codes from 5 to 9 have no ITEM row in this list.
            ItemRow("value") = 10
            ItemRow("display") = "No Pressure Transducer Signal"
            ItemRow("spanish") = "* No Pressure Transducer Signal"
            ItemRow("forecolor") = "-1"
            ItemRow("backcolor") = "-4179669"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 11
            ItemRow("display") = "No Thermocouple Signal"
            ItemRow("spanish") = "* No Thermocouple Signal"
            ItemRow("forecolor") = "-1"
            ItemRow("backcolor") = "-4179669"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 12
            ItemRow("display") = "High Inlet Pressure"
            ItemRow("spanish") = "* High Inlet Pressure"
            ItemRow("forecolor") = "-1"
            ItemRow("backcolor") = "-4179669"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 13
            ItemRow("display") = "Low Inlet Pressure"
            ItemRow("spanish") = "* Low Inlet Pressure"
            ItemRow("forecolor") = "-1"
            ItemRow("backcolor") = "-4179669"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 14
            ItemRow("display") = "High Temperature"
            ItemRow("spanish") = "* High Temperature"
            ItemRow("forecolor") = "-1"
            ItemRow("backcolor") = "-4179669"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 15
            ItemRow("display") = "No Initial Warm Up"
            ItemRow("spanish") = "* No Initial Warm Up"
            ItemRow("forecolor") = "-1"
            ItemRow("backcolor") = "-4179669"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 16
            ItemRow("display") = "Accumulator Tank Has Been Liquid Filled"
            ItemRow("spanish") = "* Accumulator Tank Has Been Liquid Filled"
            ItemRow("forecolor") = "-1"
            ItemRow("backcolor") = "-4179669"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
            ItemRow = dsLookups.Tables("ITEM").NewRow
            ItemRow("value") = 17
            ItemRow("display") = "Potentially Dangerous Conditions"
            ItemRow("spanish") = "* Potentially Dangerous Conditions"
            ItemRow("forecolor") = "-1"
            ItemRow("backcolor") = "-4179669"
            ItemRow("LOOKUPLIST_Id") = LookupId
            dsLookups.Tables("ITEM").Rows.Add(ItemRow)
        End If

        ' Nothing is written when every list was already present, so repeated runs against a
        ' complete DataSet leave IDLookups.xml untouched.
        If Modified Then
            ' The helper receives the configuration folder, the file name, the updated DataSet and
            ' the copy taken at the start. How it stores the backup is decided inside that helper.
            AlveZa.Global.Functions.WriteDatasetWithBackup(AlveZa.Global.Configuration.ConfigurationDataPath, "IDLookups.xml", dsLookups, BackupDataSet)
        End If

    End Sub

    ''' <summary>
    ''' Read-only access to AllDataservTableRelations under a second name; LoadTableRelations adds
    ''' its relations through this property.
    ''' </summary>
    Public ReadOnly Property AllBeltadorTableRelations As DataservData.RelationCollection
        Get
            Return AllDataservTableRelations
        End Get
    End Property

    ''' <summary>
    ''' The relation entries come only from TableRelation.xml in the configuration folder; nothing
    ''' here builds a relation in code. Each call adds to the collection without clearing it first,
    ''' so calling it twice would add every relation a second time.
    ''' </summary>
    Private Sub LoadTableRelations()

        Dim tempDataSet As New DataSet
        ' Loading a schema before the data fixes the table shapes instead of letting ReadXml infer
        ' them. The repeated TableRelation element becomes a table with ParentTable and ChildTable
        ' columns. The nested Field element becomes its own table with ParentField and ChildField,
        ' which DataSet links to TableRelation through a generated relation.
        tempDataSet.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
  "  <xs:element name=""BeltaDorTableRelations"">" & _
    "    <xs:complexType>" & _
      "      <xs:sequence>" & _
        "        <xs:element maxOccurs=""unbounded"" name=""TableRelation"">" & _
          "          <xs:complexType>" & _
            "            <xs:sequence>" & _
              "              <xs:element name=""ParentTable"" type=""xs:string"" />" & _
              "              <xs:element name=""ChildTable"" type=""xs:string"" />" & _
              "              <xs:element name=""Field"">" & _
                "                <xs:complexType>" & _
                  "                  <xs:sequence>" & _
                    "                    <xs:element name=""ParentField"" type=""xs:string"" />" & _
                    "                    <xs:element name=""ChildField"" type=""xs:string"" />" & _
                  "                  </xs:sequence>" & _
                "                </xs:complexType>" & _
              "              </xs:element>" & _
            "            </xs:sequence>" & _
          "          </xs:complexType>" & _
        "        </xs:element>" & _
      "      </xs:sequence>" & _
    "    </xs:complexType>" & _
  "  </xs:element>" & _
"</xs:schema>"))
        ' The file name is appended straight onto ConfigurationDataPath, so that path must already
        ' end with a directory separator for the check and the read to find the file.
        If IO.File.Exists(AlveZa.Global.Configuration.ConfigurationDataPath + "TableRelation.xml") Then

            ' Fills the tables defined by the schema; elements in the file that the schema does
            ' not describe are not loaded into them.
            tempDataSet.ReadXml(AlveZa.Global.Configuration.ConfigurationDataPath + "TableRelation.xml")
            ' The TableRelation table exists because of the schema even when the file holds no
            ' entries, in which case the loop adds nothing.
            For Each row As DataRow In tempDataSet.Tables("TableRelation").Rows
                ' Each relation object is built from its whole TableRelation row. Any Field data
                ' it needs has to be reached through that row and the DataSet it belongs to.
                AllBeltadorTableRelations.Add(New DataservData.Relation(row))
            Next
        Else

            ' Writes the empty DataSet, so the new file has the root element but no relations.
            ' Later runs then take the read branch and load zero entries until relations are added
            ' to the file.
            tempDataSet.WriteXml(AlveZa.Global.Configuration.ConfigurationDataPath + "TableRelation.xml")
        End If
    End Sub

End Module
