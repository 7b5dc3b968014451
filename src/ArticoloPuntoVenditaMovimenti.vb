Imports TPCommonDB
''' <summary>
''' Records and lists stock movements for an IDArt/IDPV pair. Writes go through uspInsArtPVMov and
''' uspUpdArtPVMov, while reads come from the view with four computed entry/exit columns added. Two
''' helpers return single values from database functions. As in ArticoliPuntoVendita, each instance
''' owns one connection, opened in the constructor and closed by Dispose.
''' </summary>
Public Class ArticoloPuntoVenditaMovimenti
  Implements IDisposable

  Private _DBConn As SqlClient.SqlConnection = Nothing

  ''' <summary>
  ''' Has no ID field. ItemList keys the rows by IDPV, IDArt, CodTipo and Data, and UpdItem sends no
  ''' other identifier.
  ''' </summary>
  Public Structure ArticoloPuntoVenditaMovimento
    Public IDArt As Integer
    Public IDPV As Integer
    Public CodTipo As TipiMovimento
    Public Data As Date
    Public Quantita As Decimal
    Public QtaMisura As Decimal
    Public ValAcq As Decimal
    Public ValVend As Decimal
    ''' <summary>
    ''' The row version, returned by both procedures and stored back here after each call.
    ''' </summary>
    Public TimeStamp As Object

    ''' <summary>
    ''' CodTipo is set to Acquisto because an enum field would otherwise default to 0, which is not
    ''' a TipiMovimento member. IDs are set to -1 and the date to 1 January 1900.
    ''' </summary>
    Public Sub SetDefault()
      Me.IDArt = -1
      Me.IDPV = -1
      Me.CodTipo = TipiMovimento.Acquisto
      Me.Data = New Date(1900, 1, 1)
      Me.Quantita = 0D
      Me.QtaMisura = 0D
      Me.ValAcq = 0D
      Me.ValVend = 0D
      Me.TimeStamp = Nothing
    End Sub
  End Structure


#Region "Costanti Generali"
  Public Const TableName As String = "Articolo_PuntoVendita_Movimenti"
  Public Const ViewName As String = "viewArticolo_PuntoVendita_Movimenti"

  Public Const TableField_IDPV As String = "IDPV"
  Public Const TableField_IDArt As String = "IDArt"
  Public Const TableField_CodTipo As String = "CodTipo"
  Public Const TableField_Data As String = "Data"
  Public Const TableField_Quantita As String = "Quantita"
  Public Const TableField_QtaMisura As String = "QtaMisura"
  Public Const TableField_ValAcq As String = "ValAcq"
  Public Const TableField_ValVend As String = "ValVend"
  Public Const TableField_TimeStampCol As String = "TimeStampCol"
  ' Campi Fittizi in visualizzazione
  Public Const TableField_CodArt As String = "CodArt"
  Public Const TableField_DescrArt As String = "DescrArt"
  Public Const TableField_CodPV As String = "CodPV"
  Public Const TableField_DescrPV As String = "DescrPV"
  Public Const TableField_DescrTipo As String = "DescrTipo"
  Public Const TableField_SiglaUM As String = "SiglaUMVend"
  Public Const TableField_InfoDocRif As String = "InfoDocRif"
  Public Const TableField_PrezzoAcq As String = "PrezzoAcq"
  Public Const TableField_PrezzoVendMedio As String = "PrezzoVendMedio"
  Public Const TableField_QtaUscita As String = "QtaUscita"
  Public Const TableField_QtaMisuraUscita As String = "QtaMisuraUscita"
  Public Const TableField_QtaEntrata As String = "QtaEntrata"
  Public Const TableField_QtaMisuraEntrata As String = "QtaMisuraEntrata"

  Public Const CaptionField_DescrTipo As String = "Tipo"
  Public Const CaptionField_Data As String = "Data"
  Public Const CaptionField_Quantita As String = "Quantità"
  ''' <summary>
  ''' Captions containing vbCrLf split a column header over two lines.
  ''' </summary>
  Public Const CaptionField_QtaMisura As String = "Quantità" & vbCrLf & "Misura"
  Public Const CaptionField_ValAcq As String = "Val. Acq."
  Public Const CaptionField_ValVend As String = "Val. Vend."
  Public Const CaptionField_SiglaUM As String = "Unità" & vbCrLf & "Misura"
  Public Const CaptionField_InfoDocRif As String = "Riferimenti" & vbCrLf & "Documento"
  Public Const CaptionField_PrezzoAcq As String = "Prezzo" & vbCrLf & "Acquisto"
  Public Const CaptionField_PrezzoVendMedio As String = "Prezzo Vend." & vbCrLf & "Medio"
#End Region


  ''' <summary>
  ''' These numeric values are stored in CodTipo and hard-coded in the ItemList expressions, so
  ''' renumbering a member changes which quantity column its movements appear in.
  ''' </summary>
  Public Enum TipiMovimento
    VenditaScontrino = 1
    Acquisto = 2
    Inventario = 3
    InvRotazione = 4
    VenditaFatture = 5
    TrasfMerci = 6
    ResoMerceForn = 7
    UscitaProduzione = 8
    EntrataProduzione = 9
    ResoMerceClienteFatt = 10
  End Enum

#Region "Metodi per manipolazione della tabella"
  ''' <summary>
  ''' CodTipo is sent as ToString("D"), which is its number written as text; for example, TrasfMerci
  ''' becomes "6". Only the TimeStamp output is read back, since the structure carries no ID.
  ''' </summary>
  Public Sub AddItem(ByRef Item As ArticoloPuntoVenditaMovimento)
    '********************************************************************************
    ' Crea un nuovo Movimento su un Articolo/PuntoVendita
    '********************************************************************************
    Dim SPParams As MSSqlServer.StoredProcedureProperty

    SPParams = New MSSqlServer.StoredProcedureProperty("uspInsArtPVMov", "@" & TableField_TimeStampCol, Nothing)
    SPParams.ParametersName = New String() {"@IDArt", "@IDPV", "@" & TableField_CodTipo, "@" & TableField_Data, _
                                            "@" & TableField_Quantita, "@" & TableField_QtaMisura, "@" & TableField_ValAcq, "@" & TableField_ValVend, "@" & TableField_TimeStampCol}
    SPParams.ParametersValue = New Object() {Item.IDArt, Item.IDPV, Item.CodTipo.ToString("D"), Item.Data,
                                             Item.Quantita, Item.QtaMisura, Item.ValAcq, Item.ValVend, Nothing}

    Call New MSSqlServer().ExecStoredProcedure(SPParams, _DBConn, MSSqlServer.ReturnValueType.None, 360)

    Item.TimeStamp = SPParams.TimeStampFieldValue
  End Sub


  Public Sub UpdItem(ByRef Item As ArticoloPuntoVenditaMovimento)
    '********************************************************************************
    ' Modifica un Movimento su un su un Articolo/PuntoVendita
    '********************************************************************************
    Dim SPParams As MSSqlServer.StoredProcedureProperty

    SPParams = New MSSqlServer.StoredProcedureProperty("uspUpdArtPVMov", "@" & TableField_TimeStampCol, Nothing)
    SPParams.ParametersName = New String() {"@IDArt", "@IDPV", "@" & TableField_CodTipo, "@" & TableField_Data,
                                            "@" & TableField_Quantita, "@" & TableField_QtaMisura, "@" & TableField_ValAcq, "@" & TableField_ValVend,
                                            "@" & TableField_TimeStampCol}
    SPParams.ParametersValue = New Object() {Item.IDArt, Item.IDPV, Item.CodTipo.ToString("D"), Item.Data,
                                             Item.Quantita, Item.QtaMisura, Item.ValAcq, Item.ValVend,
                                             Item.TimeStamp}

    Call New MSSqlServer().ExecStoredProcedure(SPParams, _DBConn, MSSqlServer.ReturnValueType.None, 360)

    ' Stores the returned row version so the structure can be passed to UpdItem again.
    Item.TimeStamp = SPParams.TimeStampFieldValue
  End Sub
#End Region

#Region "Metodi per ottenere un DataTable"
  Public Function ItemList(Optional ByVal Fields() As String = Nothing,
                           Optional ByVal Filter As String = Nothing,
                           Optional ByVal Sort As String = Nothing) As DataTable
    '********************************************************************************
    ' Ritorna un datatable che rappresenta tutti i movimenti per un 
    ' PuntoVendita/Articolo
    '********************************************************************************
    Dim sSQL As String
    Dim Items As DataTable
    Dim NewColumn As DataColumn
    Dim Expression As String

    sSQL = "SELECT {0} FROM {1}"
    If (Fields Is Nothing OrElse Fields.Length.Equals(0)) Then
      sSQL = String.Format(sSQL, "*", ViewName)
    Else
      sSQL = String.Format(sSQL, String.Join(",", Fields), ViewName)
    End If
    If Not String.IsNullOrWhiteSpace(Filter) Then sSQL &= " WHERE " & Filter
    If Not String.IsNullOrWhiteSpace(Sort) Then sSQL &= " ORDER BY " & Sort

    ' The four key columns are passed to GetDataTable. The expressions added below read CodTipo,
    ' Quantita and QtaMisura, so a Fields list without those columns makes adding the expression
    ' columns fail.
    Items = New MSSqlServer().GetDataTable(sSQL, _DBConn, {TableField_IDPV, TableField_IDArt, TableField_CodTipo, TableField_Data}, 360)

    '********************************************************************************
    ' Aggiunge le colonne per le quantità Entrata / Uscita
    '********************************************************************************
    Expression = String.Format("IIF({0} IN (1,5,7,8) OR ({0} = 6 AND {1} < 0) OR ({0} = 4 AND {1} < 0), {1}, 0)",
                               TableField_CodTipo, TableField_Quantita)
    ' A quantity counts as exit for types 1, 5, 7 and 8 whatever its sign, and for types 6 and 4
    ' only when it is negative; in every other case the value is 0. For example, CodTipo 6 with
    ' Quantita -5 gives QtaUscita -5 and QtaEntrata 0, and Quantita 5 gives the reverse.
    NewColumn = New DataColumn(TableField_QtaUscita, GetType(Decimal), Expression)
    Items.Columns.Add(NewColumn)

    ' Applies the same rule to QtaMisura, but the sign test for types 6 and 4 uses QtaMisura
    ' itself, so its exit/entry split follows that column's own sign.
    Expression = String.Format("IIF({0} IN (1,5,7,8) OR ({0} = 6 AND {1} < 0) OR ({0} = 4 AND {1} < 0), {1}, 0)",
                               TableField_CodTipo, TableField_QtaMisura)
    NewColumn = New DataColumn(TableField_QtaMisuraUscita, GetType(Decimal), Expression)
    Items.Columns.Add(NewColumn)

    ' A quantity counts as entry for types 2, 9 and 10 always, and for types 6 and 4 only when it
    ' is positive. Type 3 matches neither rule, so its rows show 0 in all four computed columns.
    Expression = String.Format("IIF({0} IN (2,9,10) OR ({0} = 6 AND {1} > 0) OR ({0} = 4 AND {1} > 0), {1}, 0)",
                               TableField_CodTipo, TableField_Quantita)
    NewColumn = New DataColumn(TableField_QtaEntrata, GetType(Decimal), Expression)
    Items.Columns.Add(NewColumn)

    Expression = String.Format("IIF({0} IN (2,9,10) OR ({0} = 6 AND {1} > 0) OR ({0} = 4 AND {1} > 0), {1}, 0)",
                               TableField_CodTipo, TableField_QtaMisura)
    NewColumn = New DataColumn(TableField_QtaMisuraEntrata, GetType(Decimal), Expression)
    ' The DataTable computes the expression columns itself and recalculates them whenever the
    ' source columns change.
    Items.Columns.Add(NewColumn)

    Return Items
  End Function
#End Region

#Region "Altri Metodi Pubblici"
  ''' <summary>
  ''' Calls ufnComputeQtaGiacenzaArticolo with IDPV first and IDArt second, the reverse of this
  ''' method's parameter order, and with Data formatted by the yyyyMMdd pattern.
  ''' </summary>
  Public Function ComputeQtaGiacenzaArt(ByVal IDArt As Integer,
                                        ByVal IDPV As Integer,
                                        ByVal Data As Date) As Integer
    Dim sSQL As String

    sSQL = "SELECT dbo.ufnComputeQtaGiacenzaArticolo ({0}, {1}, '{2: yyyyMMdd}')"
    sSQL = String.Format(sSQL, IDPV, IDArt, Data)
    ' The scalar Object is converted to Integer on return, so a fractional result is rounded to a
    ' whole number (2.5 gives 2, 3.5 gives 4).
    Return New MSSqlServer().ExecuteScalar(sSQL, _DBConn)
  End Function

  ''' <summary>
  ''' Uses the same call pattern and the same IDPV-then-IDArt argument order as
  ''' ComputeQtaGiacenzaArt, but keeps the result as Decimal.
  ''' </summary>
  Public Function ComputeQtaMisuraGiacenzaArt(ByVal IDArt As Integer,
                                              ByVal IDPV As Integer,
                                              ByVal Data As Date) As Decimal
    Dim sSQL As String

    sSQL = "SELECT dbo.ufnComputeQtaMisuraGiacenzaArticolo ({0}, {1}, '{2: yyyyMMdd}')"
    sSQL = String.Format(sSQL, IDPV, IDArt, Data)
    Return New MSSqlServer().ExecuteScalar(sSQL, _DBConn)
  End Function
#End Region

#Region " IDisposable Support "
  ' Per rilevare chiamate ridondanti
  Private disposedValue As Boolean

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' The first call with disposing True closes and releases the connection, and the flag turns
    ' any later call into a no-op.
    If Not Me.disposedValue Then
      If disposing Then
        If _DBConn IsNot Nothing Then
          _DBConn.Close()
          _DBConn.Dispose()
          _DBConn = Nothing
        End If
      End If
    End If

    Me.disposedValue = True
  End Sub

#Region " IDisposable Support "
  ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
    Dispose(True)
    ' Tells the runtime that no finalizer needs to run once the object has been disposed.
    GC.SuppressFinalize(Me)
  End Sub
#End Region

#End Region

#Region "Costruttori e Distruttori"
  ''' <summary>
  ''' Opens the connection that every method of the instance uses, so each instance should be
  ''' disposed when no longer needed.
  ''' </summary>
  Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
    _DBConn = New MSSqlServer().OpenDBConn(DBParams, 400, 120)
  End Sub
#End Region

End Class
