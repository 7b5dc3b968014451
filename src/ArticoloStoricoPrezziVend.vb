' Reads and writes the sale-price history of articles, with five PrezzoVendIvato price fields per
' entry. It follows the same pattern as ArticoloStoricoPrezziAcq: one connection opened in New and
' closed in Dispose, writes through a stored procedure and reads from a view. AddItem and UpdItem
' both call uspInsArtStoricoPrzVend and copy the returned timestamp into the caller's structure.
' UpdItem sends the structure's current TimeStamp and writes no log line. Item2DataRow is shared
' and fills the description columns from lookup tables the caller passes in.
Imports TPCommonDB
Imports TPCommonDB.MSSqlServer
Imports TPCommon.Log
Imports System.Data.SqlClient

Public Class ArticoloStoricoPrezziVend
    Implements IDisposable

#Region " Definizione costanti e strutture "

    ''' <summary>
    ''' Opened in New, used by every data method, and closed and cleared in Dispose.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    Public Const TableName As String = "Articolo_StoricoPrezziVend"
    Public Const ViewName As String = "viewArticolo_StoricoPrezziVend"

    ''' <summary>
    ''' These names serve as both stored-procedure parameter names and DataRow column keys; this
    ''' history has no supplier or discount columns.
    ''' </summary>
    Public Const TableField_IDClusterPrezzi As String = "IDClusterPrezzi"
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_CodCausale As String = "CodCausale"
    Public Const TableField_PrezzoVendIvato As String = "PrezzoVendIvato"
    Public Const TableField_PrezzoVendIvato2 As String = "PrezzoVendIvato2"
    Public Const TableField_PrezzoVendIvato3 As String = "PrezzoVendIvato3"
    Public Const TableField_PrezzoVendIvato4 As String = "PrezzoVendIvato4"
    Public Const TableField_PrezzoVendIvato5 As String = "PrezzoVendIvato5"

    Public Const TableField_DescrCausale As String = "DescrCausale"
    Public Const TableField_DescrClusterPrezzi As String = "DescrClusterPrezzi"

    ''' <summary>
    ''' A value type, so a new instance holds zeros and Nothing until SetDefault runs; pass it ByRef
    ''' wherever a method must write back into it.
    ''' </summary>
    Structure ArticoloStoricoPrezzoVend
        Public IDClusterPrezzi As Integer
        Public IDArt As Integer
        Public Data As DateTime
        Public CodCausale As Causale
        Public PrezzoVendIvato As Decimal
        Public PrezzoVendIvato2 As Decimal
        Public PrezzoVendIvato3 As Decimal
        Public PrezzoVendIvato4 As Decimal
        Public PrezzoVendIvato5 As Decimal
        ''' <summary>
        ''' UpdItem sends this value to the procedure, and each write replaces it with the value
        ''' read back.
        ''' </summary>
        Public TimeStamp As Object
        ''' <summary>
        ''' Sets -1 for both IDs, 1/1/1900 for Data, ModificaManualeArticolo as the reason, and zero
        ''' for all five prices.
        ''' </summary>
        Public Sub SetDefault()
            IDClusterPrezzi = -1
            IDArt = -1
            Data = #1/1/1900#
            CodCausale = Causale.ModificaManualeArticolo
            PrezzoVendIvato = Decimal.Zero
            PrezzoVendIvato2 = Decimal.Zero
            PrezzoVendIvato3 = Decimal.Zero
            PrezzoVendIvato4 = Decimal.Zero
            PrezzoVendIvato5 = Decimal.Zero
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Adds FlussoCeDi = 3, which the purchase Causale does not have; the two enums are separate
    ''' types, and these numbers are what Item2DataRow matches in Codice.
    ''' </summary>
    Public Enum Causale
        ModificaManualeArticolo = 1
        DocumentoAcquisto = 2
        FlussoCeDi = 3
    End Enum

#End Region

#Region " Definizione metodi "

    ''' <summary>
    ''' Item is ByRef so the caller's copy of the structure receives the timestamp read back after
    ''' the insert.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArticoloStoricoPrezzoVend)

        Dim SP As New StoredProcedureProperty("uspInsArtStoricoPrzVend", TableField_TimeStamp)
        With SP
            ' Paired with ParametersValue by position, so both arrays must keep the same order and
            ' length.
            .ParametersName = {TableField_IDClusterPrezzi _
                               , TableField_IDArt _
                               , TableField_Data _
                               , TableField_CodCausale _
                               , TableField_PrezzoVendIvato _
                               , TableField_PrezzoVendIvato2 _
                               , TableField_PrezzoVendIvato3 _
                               , TableField_PrezzoVendIvato4 _
                               , TableField_PrezzoVendIvato5 _
                               , TableField_TimeStamp _
                              }

            ' The reason goes out as its integer formatted with DBNumericFormat, e.g. FlussoCeDi
            ' as 3 in that format; TimeStamp goes out as Nothing.
            .ParametersValue = {Item.IDClusterPrezzi _
                               , Item.IDArt _
                               , Item.Data _
                               , CInt(Item.CodCausale).ToString(DBNumericFormat) _
                               , Item.PrezzoVendIvato _
                               , Item.PrezzoVendIvato2 _
                               , Item.PrezzoVendIvato3 _
                               , Item.PrezzoVendIvato4 _
                               , Item.PrezzoVendIvato5 _
                               , Nothing}
        End With

        Dim Client As New MSSqlServer
        ' If this call throws, the timestamp assignment and the log line below are skipped.
        Client.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, CommandTimeOutForUpdate)

        'restituisco il timestamp
        Item.TimeStamp = SP.TimeStampFieldValue

        ' Logs all five prices with two decimals, e.g. 12.5 becomes 12.50.
        WriteLog(LevelType.Info, LoggerType.LogFile, String.Format("Salvato storico prezzo articolo ID: {0} {1} {2:dd/MM/yyyy HH:mm:ss} {3:#,##0.00} {4:#,##0.00} {5:#,##0.00} {6:#,##0.00} {7:#,##0.00}" _
                 , Item.IDClusterPrezzi _
                 , Item.IDArt _
                 , Item.Data _
                 , Item.PrezzoVendIvato _
                 , Item.PrezzoVendIvato2 _
                 , Item.PrezzoVendIvato3 _
                 , Item.PrezzoVendIvato4 _
                 , Item.PrezzoVendIvato5))

    End Sub

    ''' <summary>
    ''' Uses the same procedure name and parameter list as AddItem, but the TimeStamp slot carries
    ''' Item.TimeStamp instead of Nothing.
    ''' </summary>
    Public Sub UpdItem(ByRef Item As ArticoloStoricoPrezzoVend)

        Dim SP As New StoredProcedureProperty("uspInsArtStoricoPrzVend", TableField_TimeStamp)
        With SP
            .ParametersName = {TableField_IDClusterPrezzi _
                               , TableField_IDArt _
                               , TableField_Data _
                               , TableField_CodCausale _
                               , TableField_PrezzoVendIvato _
                               , TableField_PrezzoVendIvato2 _
                               , TableField_PrezzoVendIvato3 _
                               , TableField_PrezzoVendIvato4 _
                               , TableField_PrezzoVendIvato5 _
                               , TableField_TimeStamp _
                              }

            .ParametersValue = {Item.IDClusterPrezzi _
                               , Item.IDArt _
                               , Item.Data _
                               , CInt(Item.CodCausale).ToString(DBNumericFormat) _
                               , Item.PrezzoVendIvato _
                               , Item.PrezzoVendIvato2 _
                               , Item.PrezzoVendIvato3 _
                               , Item.PrezzoVendIvato4 _
                               , Item.PrezzoVendIvato5 _
                               , Item.TimeStamp}
        End With

        Dim Client As New MSSqlServer
        Client.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, CommandTimeOutForUpdate)

        'restituisco il timestamp
        Item.TimeStamp = SP.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Builds the same SELECT as the purchase history but on this view; Filter and Sort are
    ''' appended verbatim, e.g. Filter "IDArt = 7" adds WHERE IDArt = 7.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields As String() = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable

        Dim SelectCommand As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SelectCommand = String.Format(SelectCommand, "*", ViewName)
        Else
            SelectCommand = String.Format(SelectCommand, String.Join(",", Fields), ViewName)
        End If
        ' A whitespace-only Filter or Sort is skipped, so no empty clause is added.
        If Not String.IsNullOrWhiteSpace(Filter) Then SelectCommand &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SelectCommand &= " ORDER BY " & Sort

        Dim Client As New MSSqlServer
        Return Client.GetDataTable(SelectCommand, _DBConn, {TableField_IDClusterPrezzi, TableField_IDArt, TableField_Data}, 360)

    End Function

    Public Function ItemListSchema() As DataTable

        Dim Client As New MSSqlServer
        Return Client.GetTableSchema(ViewName, _DBConn)

    End Function

    ''' <summary>
    ''' Copies every field except TimeStamp into ItemRow by name; either lookup table can be Nothing
    ''' to skip its description.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As ArticoloStoricoPrezzoVend, ByRef ItemRow As DataRow, ByVal Causali As DataTable, ByVal ClusterPrezzi As DataTable)

        ItemRow(TableField_IDClusterPrezzi) = Item.IDClusterPrezzi
        ItemRow(TableField_IDArt) = Item.IDArt
        ItemRow(TableField_Data) = Item.Data
        ItemRow(TableField_CodCausale) = Item.CodCausale
        ItemRow(TableField_PrezzoVendIvato) = Item.PrezzoVendIvato
        ItemRow(TableField_PrezzoVendIvato2) = Item.PrezzoVendIvato2
        ItemRow(TableField_PrezzoVendIvato3) = Item.PrezzoVendIvato3
        ItemRow(TableField_PrezzoVendIvato4) = Item.PrezzoVendIvato4
        ItemRow(TableField_PrezzoVendIvato5) = Item.PrezzoVendIvato5

        If Causali IsNot Nothing Then
            ' FlussoCeDi gives the filter "Codice = 3"; if no row matches, element (0) throws, so
            ' Causali must hold every code used.
            ItemRow(TableField_DescrCausale) = Causali.Select("Codice" & " = " & Item.CodCausale.ToString("D"))(0).Item("Descrizione").ToString.Trim
        End If
        If ClusterPrezzi IsNot Nothing Then
            ' Rows.Find needs a primary key on ClusterPrezzi; an unknown ID returns Nothing, and
            ' reading Descrizione from it then throws.
            ItemRow(TableField_DescrClusterPrezzi) = ClusterPrezzi.Rows.Find(Item.IDClusterPrezzi)("Descrizione").ToString.Trim
        End If

    End Sub

    ''' <summary>
    ''' Each instance opens its own connection here and keeps it until Dispose.
    ''' </summary>
    Sub New(ByVal DBParams As DBParameters)

        Dim Client As New MSSqlServer
        _DBConn = Client.OpenDBConn(DBParams)

    End Sub

    '*ATTENZIONE*: vedere MSDN "Metodo completo Dispose" per dettagli
    Private disposedValue As Boolean
    ''' <summary>
    ''' Closes and releases the connection whatever its state. A second call finds disposedValue
    ''' set and does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        If Not Me.disposedValue Then
            If disposing Then
                'Rilasciamo le risorse gestite chiamate in modo esplicito

                If _DBConn IsNot Nothing Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If

            End If

            'Qui rilasciamo le eventuali risorse non gestite condivise

        End If
        ' Set even when disposing is False, so a later Dispose(True) would not close the
        ' connection.
        Me.disposedValue = True

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non cambiare questo codice. Inserire il codice di pulitura nell'override di Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
