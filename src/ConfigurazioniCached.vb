' Keeps an in-memory list of configuration rows, loaded through Configurazioni when the object is
' built and reloaded by Refresh. Each getter finds the first row matching a type and code and
' reads its text or numeric field, returning a fallback when no row matches. Narrower integer,
' date, decimal and boolean getters are built on the Int64 or string getters. Updates change the
' cached row first and then write it back through a new Configurazioni opened with the stored
' DBParams.
Option Strict Off
Option Explicit On
Imports System.Collections.ObjectModel
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.Base.Objects.Anags
Imports Sydadex.DB.SqlServer

Public Class ConfigurazioniCached

    ''' <summary>
    ''' Kept so that Refresh and UpdItem can each open their own Configurazioni.
    ''' </summary>
    Private _DBParams As SqlServerRepository.DBParams
    Private _Items As List(Of Configurazione)


    Public Function GetValInt64(ByVal CodTipo As Configurazione_Tipo, ByVal Codice As Integer) As Int64

        Dim x As Configurazione

        ' Linear search in which the first matching row wins; a missing row gives 0.
        x = _Items.Find(Function(item) item.CodTipo = CodTipo AndAlso item.Codice = Codice)

        If Not x Is Nothing Then Return x.ValoreNum

        Return 0

    End Function

    Public Function GetValInt32(ByVal CodTipo As Configurazione_Tipo, ByVal Codice As Integer) As Integer

        ' Option Strict Off lets the Int64 narrow implicitly, so a stored value outside the Int32
        ' range raises OverflowException.
        Return GetValInt64(CodTipo, Codice)

    End Function

    Public Function GetValInt16(ByVal CodTipo As Configurazione_Tipo, ByVal Codice As Integer) As Int16

        Return GetValInt64(CodTipo, Codice)

    End Function

    Public Function GetValByte(ByVal CodTipo As Configurazione_Tipo, ByVal Codice As Integer) As Byte

        Return GetValInt64(CodTipo, Codice)

    End Function

    Public Function GetValString(ByVal CodTipo As Configurazione_Tipo, ByVal Codice As Integer) As String

        Dim x As Configurazione

        x = _Items.Find(Function(item) item.CodTipo = CodTipo AndAlso item.Codice = Codice)

        If Not x Is Nothing Then Return x.Valore

        Return String.Empty

    End Function

    Public Function GetValArrayString(ByVal CodTipo As Configurazione_Tipo, ByVal Codice As Integer) As String()

        ' A missing row yields an array holding one empty string, not an empty array.
        Return GetValString(CodTipo, Codice).Split("|"c)

    End Function

    Public Function GetValCollectionInteger(ByVal CodTipo As Configurazione_Tipo, ByVal Codice As Integer) As Collection(Of Integer)

        Dim Values As String() = GetValString(CodTipo, Codice).Split("|"c)
        Dim x As New Collection(Of Integer)

        'Recupero i valori dalla stringa
        For Each Val As String In Values
            ' Empty segments, such as those from "1||2" or a trailing "|", are skipped; any other
            ' non-numeric segment makes Integer.Parse throw.
            If Not String.IsNullOrEmpty(Val) Then
                x.Add(Integer.Parse(Val))
            End If
        Next

        Return x

    End Function

    Public Function GetValDate(ByVal CodTipo As Configurazione_Tipo, ByVal Codice As Integer) As Date

        ' ValoreNum must hold eight digits in yyyyMMdd order; a missing row gives "0", which fails
        ' ParseExact with FormatException.
        Return Date.ParseExact(GetValInt64(CodTipo, Codice).ToString(), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

    End Function

    Public Function GetValBoolean(ByVal CodTipo As Configurazione_Tipo, ByVal Codice As Integer, Optional [Default] As Boolean = False) As Boolean

        Dim x As Configurazione

        x = _Items.Find(Function(item) item.CodTipo = CodTipo AndAlso item.Codice = Codice)

        ' Only exactly 1 counts as True, so 2 or -1 read as False.
        If Not x Is Nothing Then Return x.ValoreNum = 1

        Return [Default]

    End Function

    Public Function GetValDecimal(ByVal CodTipo As Configurazione_Tipo, ByVal Codice As Integer, Optional Decimals As Byte = 2) As Decimal

        Dim ValueLong As Long = GetValInt64(CodTipo, Codice)

        ' 10 ^ Decimals is a Double: 12345 with the default 2 becomes 12345 / 100 = 123.45,
        ' converted to Decimal on return.
        Return ValueLong / (10 ^ Decimals)

    End Function

    Public Function GetValBinary(ByVal CodTipo As Configurazione_Tipo, ByVal Codice As Integer) As String

        Dim x As Configurazione

        x = _Items.Find(Function(item) item.CodTipo = CodTipo AndAlso item.Codice = Codice)

        If Not x Is Nothing Then Return x.ValoreBinaryResolved

        Return String.Empty

    End Function

    Public Sub UpdItem(ByVal CodTipo As Configurazione_Tipo, ByVal Codice As Integer, ByVal Valore As String, ByVal ValoreNum As Long)

        Dim x As Configurazione

        x = _Items.Find(Function(item) item.CodTipo = CodTipo AndAlso item.Codice = Codice)

        ' A code not already in the cache is ignored: nothing is inserted and nothing is written.
        If Not x Is Nothing Then

            x.Valore = Valore
            x.ValoreNum = ValoreNum

            Using objClass As New Configurazioni(_DBParams)

                objClass.UpdItem(x)

            End Using

        End If

    End Sub

	Public Sub UpdBool(ByVal CodTipo As Configurazione_Tipo, ByVal Codice As Integer, ByVal Valore As Boolean)
		' True and False are stored as 1 and 0 in ValoreNum, matching GetValBoolean, and the text
		' value is cleared.
		UpdItem(CodTipo, Codice, String.Empty, If(Valore, 1, 0))
	End Sub


    Public Sub UpdStr(ByVal CodTipo As Configurazione_Tipo, ByVal Codice As Integer, ByVal Valore As String)
        ' The stored text is trimmed and the numeric value is reset to 0.
        UpdItem(CodTipo, Codice, Valore.Trim(), 0)
    End Sub


    Public Sub UpdNum(ByVal CodTipo As Configurazione_Tipo, ByVal Codice As Integer, ByVal Valore As Long)
        UpdItem(CodTipo, Codice, String.Empty, Valore)
    End Sub


    Public Sub Refresh()

        Using objClass As New Configurazioni(_DBParams)

            ' Replaces the whole list, so edits made only to the old Configurazione objects are
            ' dropped.
            _Items = objClass.GetItems(Nothing, Nothing)

        End Using

    End Sub

    Public Sub New(ByVal DBParams As SqlServerRepository.DBParams)

        MyBase.New()

        _DBParams = DBParams

        Using objClass As New Configurazioni(_DBParams)

            _Items = objClass.GetItems(Nothing, Nothing)

        End Using

    End Sub

End Class
