' Stand-in for the languages driver interface of the outside Common assembly, as the Implements
' clauses of CDriverLingue need it.
Imports System.Data.OleDb

Namespace Global.Common

    Public Interface IDriverLingue
        Function GetTabellaLingue(ByVal Programma As String) As CTabelleLinguaProgramma
        WriteOnly Property IdLinguaAttiva_Stampa As Integer
        WriteOnly Property IdLinguaAttiva As Integer
        WriteOnly Property ShowTranslationsID As Boolean
        Function AggiornaTabellaLingue(ByVal Programma As String, Optional ByVal overrideDatabase_Cst As OleDbConnection = Nothing) As CTabelleLinguaProgramma
        Function GetListaProgrammi() As DataTable
        Function IdLinguaDaNome(ByVal sLingua As String, Optional ByVal bDBCustomer As Boolean = False) As Integer
        Function DaNomeIdLingua(ByVal IdLingua As Integer, Optional ByVal bDBCustomer As Boolean = False) As String
        Function IconaDaNomeLingua(ByVal sLingua As String, Optional ByVal bDBCustomer As Boolean = False) As String
        Function NomeInternazionale(ByVal sLingua As String, Optional ByVal bDBCustomer As Boolean = False) As String
        Function LinguaDefault(ByVal sLingua As String, Optional ByVal bDBCustomer As Boolean = False) As Boolean
        Function ListaLingue_dt(Optional ByVal bSoloAbilitate As Boolean = True, Optional ByVal bDBCustomer As Boolean = False) As DataTable
        Function ListaLingue(Optional ByVal bSoloAbilitate As Boolean = True, Optional ByVal bDBCustomer As Boolean = False) As List(Of String)
        Function ListaIconeLingue() As List(Of String)
        Function GetInfoLingueAbilitate() As DataTable
    End Interface

End Namespace
