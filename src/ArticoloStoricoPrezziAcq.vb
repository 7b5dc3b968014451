' Reads and writes the purchase-price history of articles in SQL Server over one connection that
' the constructor opens and Dispose closes, so every data call must happen between those two.
' AddItem and UpdItem send an ArticoloStoricoPrezzoAcq to a stored procedure by parameter name.
' They then copy the timestamp the call returns into the caller's structure and write a log line.
' ItemList and ItemListSchema read from the view, not the table. Item2DataRow is shared and needs
' no connection: it copies a structure into a DataRow and fills descriptions from lookup tables
' the caller supplies.
Imports TPCommonDB
Imports TPCommonDB.MSSqlServer
Imports TPCommon.Log
Imports System.Data.SqlClient

Public Class ArticoloStoricoPrezziAcq
    Implements IDisposable

#Region " Definizione costanti e strutture "

    ''' <summary>
    ''' Set once in New, used by every data method, then closed and set to Nothing in Dispose, so a
    ''' call made after Dispose hands Nothing to the client.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    Public Const TableName As String = "Articolo_StoricoPrezziAcq"
    ''' <summary>
    ''' ItemList and ItemListSchema both read from this view, so the columns they return are the
    ''' view's, not the table's.
    ''' </summary>
    Public Const ViewName As String = "viewArticolo_StoricoPrezziAcq"

    ''' <summary>
    ''' These names serve both as stored-procedure parameter names in AddItem and UpdItem and as
    ''' DataRow column keys in Item2DataRow, so a rename must agree with the database and with any
    ''' table built from ItemListSchema.
    ''' </summary>
    Public Const TableField_IDClusterPrezzi As String = "IDClusterPrezzi"
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_IDFornitore As String = "IDFornitore"
    Public Const TableField_CodArtForn As String = "CodArtForn"
    Public Const TableField_CodCausale As String = "CodCausale"
    Public Const TableField_PrezzoAcq As String = "PrezzoAcq"
    Public Const TableField_CostoAggVal As String = "CostoAggVal"
    Public Const TableField_CostoAggPerc As String = "CostoAggPerc"
    Public Const TableField_ScontoVal As String = "ScontoVal"
    Public Const TableField_ScontoPerc As String = "ScontoPerc"
    Public Const TableField_ScontoMerce As String = "ScontoMerce"
    Public Const TableField_Ventilazioni As String = "Ventilazioni"
    Public Const TableField_PrezzoAcqNetto As String = "PrezzoAcqNetto"

    ''' <summary>
    ''' Description columns are never sent to the stored procedures; Item2DataRow fills DescrCausale
    ''' and DescrClusterPrezzi from lookup tables, and none of the methods here sets DescrForn.
    ''' </summary>
    Public Const TableField_DescrCausale As String = "DescrCausale"
    Public Const TableField_DescrClusterPrezzi As String = "DescrClusterPrezzi"
    Public Const TableField_DescrForn As String = "DescrForn"

    ''' <summary>
    ''' Grid captions; those joined with vbCrLf split the header over two lines, e.g. "Costo Agg."
    ''' above "Val.".
    ''' </summary>
    Public Const CaptionField_DescrCausale As String = "Causale"
    Public Const CaptionField_DescrClusterPrezzi As String = "Cluster"
    Public Const CaptionField_Data As String = "Data"
    Public Const CaptionField_PrezzoAcq As String = "Prezzo Acq."
    Public Const CaptionField_CostoAggVal As String = "Costo Agg." & vbCrLf & "Val."
    Public Const CaptionField_CostoAggPerc As String = "Costo Agg." & vbCrLf & "Perc."
    Public Const CaptionField_ScontoVal As String = "Sconto Val."
    Public Const CaptionField_ScontoPerc As String = "Sconto" & vbCrLf & "Perc."
    Public Const CaptionField_ScontoMerce As String = "Sconto" & vbCrLf & "Merce"
    Public Const CaptionField_Ventilazioni As String = "Ventilazioni"
    Public Const CaptionField_PrezzoAcqNetto As String = "Prezzo Acq." & vbCrLf & "Netto"
    Public Const CaptionField_DescrForn As String = "Fornitore"
    Public Const CaptionField_CodArtForn As String = "Cod. Art. Forn."

    ''' <summary>
    ''' A value type holding one history entry; a fresh instance holds zeros and Nothing rather than
    ''' the defaults, so call SetDefault first, and pass it ByRef wherever a method must write back
    ''' into it.
    ''' </summary>
    Structure ArticoloStoricoPrezzoAcq
        Public IDClusterPrezzi As Integer
        Public IDArt As Integer
        Public Data As DateTime
        Public IDFornitore As Integer
        Public CodArtForn As String
        Public CodCausale As Causale
        Public PrezzoAcq As Decimal
        Public CostoAggVal As Decimal
        Public CostoAggPerc As Decimal
        Public ScontoVal As Decimal
        ''' <summary>
        ''' ScontoPerc and ScontoMerce are strings, not decimals, and are passed through unchanged
        ''' to the procedure and to the DataRow.
        ''' </summary>
        Public ScontoPerc As String
        Public ScontoMerce As String
        Public Ventilazioni As Decimal
        Public PrezzoAcqNetto As Decimal
        ''' <summary>
        ''' Nothing until AddItem or UpdItem copies in the stored procedure's timestamp value.
        ''' </summary>
        Public TimeStamp As Object
        ''' <summary>
        ''' Marks an entry as not yet filled: -1 for the three IDs, 1/1/1900 for Data, and
        ''' ModificaManualeArticolo as the reason.
        ''' </summary>
        Public Sub SetDefault()
            IDClusterPrezzi = -1
            IDArt = -1
            Data = #1/1/1900#
            IDFornitore = -1
            CodArtForn = String.Empty
            CodCausale = Causale.ModificaManualeArticolo
            PrezzoAcq = Decimal.Zero
            CostoAggVal = Decimal.Zero
            CostoAggPerc = Decimal.Zero
            ScontoVal = Decimal.Zero
            ScontoPerc = String.Empty
            ScontoMerce = String.Empty
            Ventilazioni = Decimal.Zero
            PrezzoAcqNetto = Decimal.Zero
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' These integer values are what the stored procedures receive and what Item2DataRow matches
    ''' against the Codice column, so renumbering them breaks both.
    ''' </summary>
    Public Enum Causale
        ModificaManualeArticolo = 1
        DocumentoAcquisto = 2
    End Enum

#End Region

#Region " Definizione metodi "

    ''' <summary>
    ''' Inserts a history row through uspInsArtStoricoPrzAcq; Item is ByRef because the structure is
    ''' a value type, and without it the caller's copy would never receive the timestamp.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArticoloStoricoPrezzoAcq)

        Dim SP As New StoredProcedureProperty("uspInsArtStoricoPrzAcq", TableField_TimeStamp)
        With SP
            ' Names and values are paired by position, so both arrays must keep the same order and
            ' length; the last name matches the TimeStamp field given to the
            ' StoredProcedureProperty constructor.
            .ParametersName = {TableField_IDClusterPrezzi _
                               , TableField_IDArt _
                               , TableField_Data _
                               , TableField_IDFornitore _
                               , TableField_CodArtForn _
                               , TableField_CodCausale _
                               , TableField_PrezzoAcq _
                               , TableField_CostoAggVal _
                               , TableField_CostoAggPerc _
                               , TableField_ScontoVal _
                               , TableField_ScontoPerc _
                               , TableField_ScontoMerce _
                               , TableField_Ventilazioni _
                               , TableField_PrezzoAcqNetto _
                               , TableField_TimeStamp _
                              }

            ' The reason is sent as its integer formatted with DBNumericFormat, e.g.
            ' DocumentoAcquisto goes out as 2 in that format; the TimeStamp slot goes out as
            ' Nothing.
            .ParametersValue = {Item.IDClusterPrezzi _
                               , Item.IDArt _
                               , Item.Data _
                               , Item.IDFornitore _
                               , Item.CodArtForn _
                               , CInt(Item.CodCausale).ToString(DBNumericFormat) _
                               , Item.PrezzoAcq _
                               , Item.CostoAggVal _
                               , Item.CostoAggPerc _
                               , Item.ScontoVal _
                               , Item.ScontoPerc _
                               , Item.ScontoMerce _
                               , Item.Ventilazioni _
                               , Item.PrezzoAcqNetto _
                               , Nothing}
        End With

        Dim Client As New MSSqlServer
        ' If the procedure call throws, the exception leaves this method, so neither the timestamp
        ' assignment nor the log line runs.
        Client.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, CommandTimeOutForUpdate)

        'restituisco il timestamp
        Item.TimeStamp = SP.TimeStampFieldValue

        ' Logs cluster, article, date and net price, the price with three decimals, e.g. 1234.5
        ' becomes 1,234.500 under a culture that groups with commas.
        WriteLog(LevelType.Info, LoggerType.LogFile, String.Format("Salvato storico prezzo articolo ID: {0} {1} {2:dd/MM/yyyy HH:mm:ss} {3:#,##0.000}" _
                 , Item.IDClusterPrezzi _
                 , Item.IDArt _
                 , Item.Data _
                 , Item.PrezzoAcqNetto))

    End Sub

    ''' <summary>
    ''' Same parameter layout as AddItem but through uspUpdArtStoricoPrzAcq; the TimeStamp slot is
    ''' again sent as Nothing, and the value read back replaces Item.TimeStamp.
    ''' </summary>
    Public Sub UpdItem(ByRef Item As ArticoloStoricoPrezzoAcq)

        Dim SP As New StoredProcedureProperty("uspUpdArtStoricoPrzAcq", TableField_TimeStamp)
        With SP
            .ParametersName = {TableField_IDClusterPrezzi _
                               , TableField_IDArt _
                               , TableField_Data _
                               , TableField_IDFornitore _
                               , TableField_CodArtForn _
                               , TableField_CodCausale _
                               , TableField_PrezzoAcq _
                               , TableField_CostoAggVal _
                               , TableField_CostoAggPerc _
                               , TableField_ScontoVal _
                               , TableField_ScontoPerc _
                               , TableField_ScontoMerce _
                               , TableField_Ventilazioni _
                               , TableField_PrezzoAcqNetto _
                               , TableField_TimeStamp _
                              }

            .ParametersValue = {Item.IDClusterPrezzi _
                               , Item.IDArt _
                               , Item.Data _
                               , Item.IDFornitore _
                               , Item.CodArtForn _
                               , CInt(Item.CodCausale).ToString(DBNumericFormat) _
                               , Item.PrezzoAcq _
                               , Item.CostoAggVal _
                               , Item.CostoAggPerc _
                               , Item.ScontoVal _
                               , Item.ScontoPerc _
                               , Item.ScontoMerce _
                               , Item.Ventilazioni _
                               , Item.PrezzoAcqNetto _
                               , Nothing}
        End With

        Dim Client As New MSSqlServer
        Client.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, CommandTimeOutForUpdate)

        'restituisco il timestamp
        Item.TimeStamp = SP.TimeStampFieldValue

        ' The log text is identical to AddItem's, so the log alone does not show whether a line
        ' came from an insert or an update.
        WriteLog(LevelType.Info, LoggerType.LogFile, String.Format("Salvato storico prezzo articolo ID: {0} {1} {2:dd/MM/yyyy HH:mm:ss} {3:#,##0.000}" _
                 , Item.IDClusterPrezzi _
                 , Item.IDArt _
                 , Item.Data _
                 , Item.PrezzoAcqNetto))

    End Sub

    ''' <summary>
    ''' With Fields missing or empty it selects every column; Filter and Sort are appended verbatim,
    ''' so they must be valid SQL on the view's columns, e.g. Fields {"IDArt","Data"}, Filter "IDArt
    ''' = 5", Sort "Data DESC" give SELECT IDArt,Data FROM viewArticolo_StoricoPrezziAcq WHERE IDArt
    ''' = 5 ORDER BY Data DESC.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields As String() = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable

        Dim SelectCommand As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SelectCommand = String.Format(SelectCommand, "*", ViewName)
        Else
            SelectCommand = String.Format(SelectCommand, String.Join(",", Fields), ViewName)
        End If
        ' A whitespace-only Filter or Sort counts as absent, so no empty WHERE or ORDER BY clause
        ' is added.
        If Not String.IsNullOrWhiteSpace(Filter) Then SelectCommand &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SelectCommand &= " ORDER BY " & Sort

        Dim Client As New MSSqlServer
        ' IDClusterPrezzi, IDArt and Data are always handed to GetDataTable, whether or not Fields
        ' selects them.
        Return Client.GetDataTable(SelectCommand, _DBConn, {TableField_IDClusterPrezzi, TableField_IDArt, TableField_Data}, 360)

    End Function

    ''' <summary>
    ''' Reads the view's schema, so it describes the same columns that ItemList returns with SELECT
    ''' *.
    ''' </summary>
    Public Function ItemListSchema() As DataTable

        Dim Client As New MSSqlServer
        Return Client.GetTableSchema(ViewName, _DBConn)

    End Function

    ''' <summary>
    ''' Copies every structure field except TimeStamp into ItemRow by column name, so the row's
    ''' table must contain each of these columns; passing Nothing for a lookup table leaves its
    ''' description column untouched.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As ArticoloStoricoPrezzoAcq, ByRef ItemRow As DataRow, ByVal Causali As DataTable, ByVal ClusterPrezzi As DataTable)

        ItemRow(TableField_IDClusterPrezzi) = Item.IDClusterPrezzi
        ItemRow(TableField_IDArt) = Item.IDArt
        ItemRow(TableField_Data) = Item.Data
        ItemRow(TableField_IDFornitore) = Item.IDFornitore
        ItemRow(TableField_CodArtForn) = Item.CodArtForn
        ItemRow(TableField_CodCausale) = Item.CodCausale
        ItemRow(TableField_PrezzoAcq) = Item.PrezzoAcq
        ItemRow(TableField_CostoAggVal) = Item.CostoAggVal
        ItemRow(TableField_CostoAggPerc) = Item.CostoAggPerc
        ItemRow(TableField_ScontoVal) = Item.ScontoVal
        ItemRow(TableField_ScontoPerc) = Item.ScontoPerc
        ItemRow(TableField_ScontoMerce) = Item.ScontoMerce
        ItemRow(TableField_Ventilazioni) = Item.Ventilazioni
        ItemRow(TableField_PrezzoAcqNetto) = Item.PrezzoAcqNetto

        If Causali IsNot Nothing Then
            ' Filters Causali on the enum's number, e.g. DocumentoAcquisto gives "Codice = 2"; if
            ' no row matches, taking element (0) throws, so Causali must hold every code in use.
            ItemRow(TableField_DescrCausale) = Causali.Select("Codice" & " = " & Item.CodCausale.ToString("D"))(0).Item("Descrizione").ToString.Trim
        End If
        If ClusterPrezzi IsNot Nothing Then
            ' Rows.Find needs a primary key on ClusterPrezzi; for an unknown ID it returns
            ' Nothing, and reading Descrizione from that throws.
            ItemRow(TableField_DescrClusterPrezzi) = ClusterPrezzi.Rows.Find(Item.IDClusterPrezzi)("Descrizione").ToString.Trim
        End If

    End Sub

    ''' <summary>
    ''' Opens the connection every instance method shares; wrap the instance in Using, or call
    ''' Dispose, so the connection gets closed.
    ''' </summary>
    Sub New(ByVal DBParams As DBParameters)

        Dim Client As New MSSqlServer
        _DBConn = Client.OpenDBConn(DBParams)

    End Sub

    '*ATTENZIONE*: vedere MSDN "Metodo completo Dispose" per dettagli
    Private disposedValue As Boolean
    ''' <summary>
    ''' The connection is closed and released whatever its state.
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
        ' Set even when disposing is False, so a later Dispose(True) would skip closing the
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
