' Builds the empty in-memory table schema that CabineTRACKData uses for cabinet component records,
' using one Shared function with no fields or shared state. The function creates a named
' DataTable, fills a fixed-size array of typed DataColumn objects at positions read from the
' project resources, adds the whole array to the table in one call, and then marks one of those
' columns as the primary key. Column names, slot positions, array sizes and the table name all
' come from My.Resources, so the schema changes whenever those resource values change. The aliases
' below let column types read as Integer and Date while resolving to System.Int32 and
' System.DateTime.
Imports RenleTro.CabineTRACK.Omega
Imports [Integer] = System.Int32
Imports [Date] = System.DateTime

Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData
    Implements ICabineTRACKData


#Region " Table Variable Retrievers "

    ''' <summary>
    ''' Returns a new DataTable with no rows on every call, so each caller owns its own table and
    ''' can add rows or constraints without affecting any other caller. Because the function is
    ''' Private and Shared, only code inside CabineTRACKData can reach it, and it needs no instance.
    ''' </summary>
    Private Shared Function CreateColumnSchema() As DataTable

        ' The table name comes from a resource string, so any code that later finds this table
        ' inside a DataSet by name depends on that same resource value.
        Dim cabinetComponents As New DataTable(My.Resources.str10341)

        ' Dim with an upper bound of num500 - 1 gives an array of exactly num500 elements indexed
        ' from 0. Every index used below must fall inside that range, or the assignment throws
        ' IndexOutOfRangeException while the schema is being built. A slot that no statement fills
        ' stays Nothing.
        Dim cabinetComponentsColumns(My.Resources.num500 - 1) As DataColumn

        ' Each of the 97 statements that follow places one column at the array position given by a
        ' resource number. That position decides where the column sits in the table, not the order
        ' of these statements. This first column's name is used again further down to look up the
        ' primary-key column, so both uses must stay in step if it is renamed.
        cabinetComponentsColumns(My.Resources.num504) = New DataColumn(My.Resources.str10362, GetType([String]))
        cabinetComponentsColumns(My.Resources.num508) = New DataColumn(My.Resources.str10379, GetType([String]))
        cabinetComponentsColumns(My.Resources.num512) = New DataColumn(My.Resources.str10390, GetType([String]))
        ' Integer is the alias for System.Int32 from the Imports at the top, so this column stores
        ' 32-bit signed whole numbers.
        cabinetComponentsColumns(My.Resources.num516) = New DataColumn(My.Resources.str10407, GetType([Integer]))
        cabinetComponentsColumns(My.Resources.num520) = New DataColumn(My.Resources.str10418, GetType([String]))
        cabinetComponentsColumns(My.Resources.num524) = New DataColumn(My.Resources.str10439, GetType([String]))
        cabinetComponentsColumns(My.Resources.num528) = New DataColumn(My.Resources.str10454, GetType([String]))
        cabinetComponentsColumns(My.Resources.num532) = New DataColumn(My.Resources.str10463, GetType([String]))
        cabinetComponentsColumns(My.Resources.num536) = New DataColumn(My.Resources.str10474, GetType([String]))
        cabinetComponentsColumns(My.Resources.num540) = New DataColumn(My.Resources.str10489, GetType([String]))
        cabinetComponentsColumns(My.Resources.num544) = New DataColumn(My.Resources.str10500, GetType([Integer]))
        ' Double columns hold 64-bit floating-point values. A value that cannot be converted to
        ' Double fails when the row field is set, not when the column is created here.
        cabinetComponentsColumns(My.Resources.num548) = New DataColumn(My.Resources.str10517, GetType([Double]))
        cabinetComponentsColumns(My.Resources.num552) = New DataColumn(My.Resources.str10536, GetType([Double]))
        cabinetComponentsColumns(My.Resources.num556) = New DataColumn(My.Resources.str10555, GetType([Double]))
        cabinetComponentsColumns(My.Resources.num560) = New DataColumn(My.Resources.str10568, GetType([String]))
        cabinetComponentsColumns(My.Resources.num564) = New DataColumn(My.Resources.str10587, GetType([Integer]))
        ' A Char column holds a single character per row, so a value written to it must convert to
        ' one character rather than a longer string.
        cabinetComponentsColumns(My.Resources.num568) = New DataColumn(My.Resources.str10604, GetType([Char]))
        cabinetComponentsColumns(My.Resources.num572) = New DataColumn(My.Resources.str10645, GetType([String]))
        cabinetComponentsColumns(My.Resources.num576) = New DataColumn(My.Resources.str10660, GetType([String]))
        cabinetComponentsColumns(My.Resources.num580) = New DataColumn(My.Resources.str10689, GetType([Double]))
        cabinetComponentsColumns(My.Resources.num584) = New DataColumn(My.Resources.str10710, GetType([Double]))
        cabinetComponentsColumns(My.Resources.num588) = New DataColumn(My.Resources.str10733, GetType([Double]))
        cabinetComponentsColumns(My.Resources.num592) = New DataColumn(My.Resources.str10756, GetType([Double]))
        cabinetComponentsColumns(My.Resources.num596) = New DataColumn(My.Resources.str10781, GetType([String]))
        cabinetComponentsColumns(My.Resources.num600) = New DataColumn(My.Resources.str10816, GetType([String]))
        cabinetComponentsColumns(My.Resources.num604) = New DataColumn(My.Resources.str10845, GetType([Integer]))
        ' Date is the alias for System.DateTime from the Imports, so this column stores a full
        ' date-and-time value.
        cabinetComponentsColumns(My.Resources.num608) = New DataColumn(My.Resources.str10862, GetType([Date]))
        cabinetComponentsColumns(My.Resources.num612) = New DataColumn(My.Resources.str10881, GetType([String]))
        cabinetComponentsColumns(My.Resources.num616) = New DataColumn(My.Resources.str10900, GetType([Integer]))
        cabinetComponentsColumns(My.Resources.num620) = New DataColumn(My.Resources.str10933, GetType([String]))
        cabinetComponentsColumns(My.Resources.num624) = New DataColumn(My.Resources.str10944, GetType([String]))
        cabinetComponentsColumns(My.Resources.num628) = New DataColumn(My.Resources.str10963, GetType([String]))
        cabinetComponentsColumns(My.Resources.num632) = New DataColumn(My.Resources.str10982, GetType([String]))
        cabinetComponentsColumns(My.Resources.num636) = New DataColumn(My.Resources.str11007, GetType([String]))
        cabinetComponentsColumns(My.Resources.num640) = New DataColumn(My.Resources.str11020, GetType([String]))
        cabinetComponentsColumns(My.Resources.num644) = New DataColumn(My.Resources.str11043, GetType([String]))
        cabinetComponentsColumns(My.Resources.num648) = New DataColumn(My.Resources.str11066, GetType([String]))
        cabinetComponentsColumns(My.Resources.num652) = New DataColumn(My.Resources.str11089, GetType([String]))
        cabinetComponentsColumns(My.Resources.num656) = New DataColumn(My.Resources.str11112, GetType([String]))
        cabinetComponentsColumns(My.Resources.num660) = New DataColumn(My.Resources.str11135, GetType([String]))
        cabinetComponentsColumns(My.Resources.num664) = New DataColumn(My.Resources.str11158, GetType([String]))
        cabinetComponentsColumns(My.Resources.num668) = New DataColumn(My.Resources.str11181, GetType([String]))
        cabinetComponentsColumns(My.Resources.num672) = New DataColumn(My.Resources.str11204, GetType([String]))
        cabinetComponentsColumns(My.Resources.num676) = New DataColumn(My.Resources.str11227, GetType([String]))
        cabinetComponentsColumns(My.Resources.num680) = New DataColumn(My.Resources.str11250, GetType([String]))
        cabinetComponentsColumns(My.Resources.num684) = New DataColumn(My.Resources.str11273, GetType([String]))
        cabinetComponentsColumns(My.Resources.num688) = New DataColumn(My.Resources.str11296, GetType([String]))
        cabinetComponentsColumns(My.Resources.num692) = New DataColumn(My.Resources.str11319, GetType([String]))
        cabinetComponentsColumns(My.Resources.num696) = New DataColumn(My.Resources.str11342, GetType([String]))
        cabinetComponentsColumns(My.Resources.num700) = New DataColumn(My.Resources.str11365, GetType([String]))
        cabinetComponentsColumns(My.Resources.num704) = New DataColumn(My.Resources.str11388, GetType([String]))
        cabinetComponentsColumns(My.Resources.num708) = New DataColumn(My.Resources.str11411, GetType([String]))
        cabinetComponentsColumns(My.Resources.num712) = New DataColumn(My.Resources.str11434, GetType([String]))
        cabinetComponentsColumns(My.Resources.num716) = New DataColumn(My.Resources.str11457, GetType([String]))
        cabinetComponentsColumns(My.Resources.num720) = New DataColumn(My.Resources.str11480, GetType([String]))
        cabinetComponentsColumns(My.Resources.num724) = New DataColumn(My.Resources.str11503, GetType([String]))
        cabinetComponentsColumns(My.Resources.num728) = New DataColumn(My.Resources.str11526, GetType([String]))
        cabinetComponentsColumns(My.Resources.num732) = New DataColumn(My.Resources.str11549, GetType([String]))
        cabinetComponentsColumns(My.Resources.num736) = New DataColumn(My.Resources.str11568, GetType([String]))
        cabinetComponentsColumns(My.Resources.num740) = New DataColumn(My.Resources.str11587, GetType([String]))
        cabinetComponentsColumns(My.Resources.num744) = New DataColumn(My.Resources.str11606, GetType([String]))
        cabinetComponentsColumns(My.Resources.num748) = New DataColumn(My.Resources.str11625, GetType([String]))
        cabinetComponentsColumns(My.Resources.num752) = New DataColumn(My.Resources.str11644, GetType([String]))
        cabinetComponentsColumns(My.Resources.num756) = New DataColumn(My.Resources.str11663, GetType([String]))
        cabinetComponentsColumns(My.Resources.num760) = New DataColumn(My.Resources.str11684, GetType([String]))
        cabinetComponentsColumns(My.Resources.num764) = New DataColumn(My.Resources.str11699, GetType([Integer]))
        cabinetComponentsColumns(My.Resources.num768) = New DataColumn(My.Resources.str11712, GetType([Integer]))
        cabinetComponentsColumns(My.Resources.num772) = New DataColumn(My.Resources.str11729, GetType([Integer]))
        cabinetComponentsColumns(My.Resources.num776) = New DataColumn(My.Resources.str11744, GetType([Integer]))
        cabinetComponentsColumns(My.Resources.num780) = New DataColumn(My.Resources.str11751, GetType([Char]))
        ' Boolean columns accept True or False. Like every column here except the key, they keep
        ' the default that allows DBNull, so a row may leave them empty.
        cabinetComponentsColumns(My.Resources.num784) = New DataColumn(My.Resources.str11770, GetType([Boolean]))
        cabinetComponentsColumns(My.Resources.num788) = New DataColumn(My.Resources.str11795, GetType([String]))
        cabinetComponentsColumns(My.Resources.num792) = New DataColumn(My.Resources.str11818, GetType([Char]))
        cabinetComponentsColumns(My.Resources.num796) = New DataColumn(My.Resources.str11833, GetType([String]))
        cabinetComponentsColumns(My.Resources.num800) = New DataColumn(My.Resources.str11842, GetType([String]))
        cabinetComponentsColumns(My.Resources.num804) = New DataColumn(My.Resources.str11857, GetType([String]))
        cabinetComponentsColumns(My.Resources.num808) = New DataColumn(My.Resources.str11874, GetType([Boolean]))
        cabinetComponentsColumns(My.Resources.num812) = New DataColumn(My.Resources.str11887, GetType([Date]))
        cabinetComponentsColumns(My.Resources.num816) = New DataColumn(My.Resources.str11910, GetType([String]))
        cabinetComponentsColumns(My.Resources.num820) = New DataColumn(My.Resources.str11927, GetType([String]))
        cabinetComponentsColumns(My.Resources.num824) = New DataColumn(My.Resources.str11942, GetType([String]))
        cabinetComponentsColumns(My.Resources.num828) = New DataColumn(My.Resources.str11955, GetType([String]))
        cabinetComponentsColumns(My.Resources.num832) = New DataColumn(My.Resources.str11972, GetType([String]))
        cabinetComponentsColumns(My.Resources.num836) = New DataColumn(My.Resources.str11991, GetType([Boolean]))
        cabinetComponentsColumns(My.Resources.num840) = New DataColumn(My.Resources.str12002, GetType([Double]))
        cabinetComponentsColumns(My.Resources.num844) = New DataColumn(My.Resources.str12019, GetType([Double]))
        cabinetComponentsColumns(My.Resources.num848) = New DataColumn(My.Resources.str12034, GetType([String]))
        cabinetComponentsColumns(My.Resources.num852) = New DataColumn(My.Resources.str12049, GetType([String]))
        cabinetComponentsColumns(My.Resources.num856) = New DataColumn(My.Resources.str12068, GetType([String]))
        cabinetComponentsColumns(My.Resources.num860) = New DataColumn(My.Resources.str12075, GetType([String]))
        cabinetComponentsColumns(My.Resources.num864) = New DataColumn(My.Resources.str12084, GetType([String]))
        cabinetComponentsColumns(My.Resources.num868) = New DataColumn(My.Resources.str12097, GetType([Integer]))
        cabinetComponentsColumns(My.Resources.num872) = New DataColumn(My.Resources.str12110, GetType([Integer]))
        cabinetComponentsColumns(My.Resources.num876) = New DataColumn(My.Resources.str12129, GetType([Integer]))
        cabinetComponentsColumns(My.Resources.num880) = New DataColumn(My.Resources.str12142, GetType([Boolean]))
        cabinetComponentsColumns(My.Resources.num884) = New DataColumn(My.Resources.str12153, GetType([String]))
        ' This is the last slot filled. A new column must use an index below num500 and a name not
        ' already in the array, because the column collection rejects a duplicate name when the
        ' array is added.
        cabinetComponentsColumns(My.Resources.num888) = New DataColumn(My.Resources.str12172, GetType([Boolean]))


        ' AddRange attaches the array's columns in index order, so the table's column order
        ' follows the resource index values. This step must come before the primary key is set,
        ' because the key lookup below finds its column by name in this table's collection.
        cabinetComponents.Columns.AddRange(cabinetComponentsColumns)

        With cabinetComponents

            ' The key array is sized from a resource in the same way as the column array, and the
            ' statement below fills the slot at num896.
            Dim pkColumns(My.Resources.num892 - 1) As DataColumn

            ' The key column is read back from the table by the same resource name used when it
            ' was created. It therefore refers to the column instance that AddRange attached to
            ' this table.
            pkColumns(My.Resources.num896) = cabinetComponents.Columns(My.Resources.str10362)

            ' Setting PrimaryKey makes the DataTable enforce uniqueness and disallow DBNull on the
            ' key column. Adding a row with a missing or repeated key value then throws, and
            ' Rows.Find can locate rows by that value.
            .PrimaryKey = pkColumns

        End With

        ' The table is returned with its columns and key in place but no rows, so loading data is
        ' left to the caller.
        Return cabinetComponents

    End Function


#End Region


End Class
End Namespace
