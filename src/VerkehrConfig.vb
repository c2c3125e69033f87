Option Explicit On
Option Strict Off
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports TORTERIO.HMap.Symbolik

''' <summary>
''' All members are shared. The DisplayName, Description and Category attributes label the
''' properties when shown in a property grid, and every setter persists through My.Settings.Save.
''' </summary>
Public Class VerkehrConfig
  Private Shared pTORTERIOAcadAppsPath As String = ""   'Kopie der Arbeitsdateien der Symbole

  Private Shared pVerkBlockColl As Collection = Nothing

  Private Shared pQueryByDate As Boolean = False   'Beim Abfragen der Verkehrszeichen, wird diese von einem speziellen Datum abgefragt
  Private Shared pQueryDateStr As String = ""      'String mit Abfragedatum


#Region "Eigenschaft des Objektes"
  ''' <summary>
  ''' Verzeichnis UserVZ
  ''' </summary>
  <DisplayName("Verzeichnis userbezogene VZ")>
  <Description("Verzeichnis, in welchem userspezifische VZ gespeichert/abgerufen werden")>
  <Category("Symbole")>
  Public Shared Property DirectoryUserVZ() As String
    Get
      Return My.Settings.HMapVerk_DirectoryUserVZ
    End Get

    Set(ByVal value As String)
      ' Only an existing folder is stored and saved; a missing one is rejected with a message
      ' and the previous folder stays in effect.
      If My.Computer.FileSystem.DirectoryExists(value) = False Then
        MsgBox("angegebenes Verzeichnis existiert nicht")
      Else
        My.Settings.HMapVerk_DirectoryUserVZ = value
        My.Settings.Save()
      End If

    End Set
  End Property


  ''' <summary>
  ''' Verzeichnis UserBM
  ''' </summary>
  <DisplayName("Verzeichnis userbezogene BM")>
  <Description("Verzeichnis, in welchem Bodenmarkierungen gespeichert/abgerufen werden")>
  <Category("Symbole")>
  Public Shared Property DirectoryUserBM() As String
    Get
      Return My.Settings.HMapVerk_DirectoryBodenmarkierungen
    End Get

    Set(ByVal value As String)
      ' As with the sign folder, a missing folder is rejected and not stored.
      If My.Computer.FileSystem.DirectoryExists(value) = False Then
        MsgBox("angegebenes Verzeichnis existiert nicht")
      Else
        My.Settings.HMapVerk_DirectoryBodenmarkierungen = value
        My.Settings.Save()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Verzeichnis für Export nach Oracle
  ''' </summary>
  <DisplayName("Verzeichnis OracleExport")>
  <Description("Verzeichnis, in welchem zur Datenkonvertierung nach Oracle die Daten zwischengespeichert werden")>
  <Category("Symbole")>
  Public Shared Property DirectoryUserOracle() As String
    Get
      Return My.Settings.HMapVerk_DirectoryOracleExport
    End Get

    Set(ByVal value As String)
      ' As with the sign folder, a missing folder is rejected and not stored.
      If My.Computer.FileSystem.DirectoryExists(value) = False Then
        MsgBox("angegebenes Verzeichnis existiert nicht")
      Else
        My.Settings.HMapVerk_DirectoryOracleExport = value
        My.Settings.Save()
      End If
    End Set
  End Property


  ''' <summary>
  ''' Skalierung Verkehrszeichenanordnung,-betrachtung
  ''' </summary>
  <DisplayName("Skalierung Verkehrszeichen")>
  <DefaultValue(1.0)>
  <Description("Skalierung Verkehrszeichen gesamt (Betrachtung, Anordnung der VZ und VZ selbst)")>
  <Category("Symbole")>
  Public Shared Property ScaleVZ() As Double
    Get
      Return My.Settings.HMapVerk_ScaleVZ
    End Get

    Set(ByVal value As Double)
      ' Zero and negative scales are rejected with a message, and the previous scale stays in
      ' effect.
      If value > 0.0 Then
        My.Settings.HMapVerk_ScaleVZ = value
        My.Settings.Save()
      Else
        MsgBox("der angegebene Wert muß > 0.0 sein")
      End If
    End Set
  End Property


  ''' <summary>
  ''' Rückgabe des Arbeitsverzeichnisses der Verkehrszeichen (Immer auch für eigene Symbole nutzen)
  ''' </summary>
  Public Shared Function TORTERIOAcadAppsPath() As String
    ' An empty string means the path has not been worked out yet; it is computed once and then
    ' reused.
    If pTORTERIOAcadAppsPath.Length = 0 Then
      Dim pathLoc As String = System.Reflection.Assembly.GetExecutingAssembly().Location
      ' Cuts off the file name, then the next line cuts one more folder. For example,
      ' "C:\Apps\HMap\bin\x.dll" gives "C:\Apps\HMap\bin" and then "C:\Apps\HMap\".
      Dim pathLoc2 As String = Left(pathLoc, pathLoc.LastIndexOf("\"))
      Dim pathLoc3 As String = Left(pathLoc2, pathLoc2.LastIndexOf("\"))
      pTORTERIOAcadAppsPath = pathLoc3 & "\"
    End If

    Return pTORTERIOAcadAppsPath
  End Function

#End Region

#Region "Eigenschaften der Datenbankverbindung"

  ''' <summary>
  ''' Bei Datenbankabfrage der VZ - aus DB holen und in Grau konvertieren?
  ''' </summary>
  <DisplayName("Bei Abfragen nach GRAU konvertieren")>
  <Description("TRUE: wenn VZ aus der Datenbank abgerufen werden, dann werden die in der DB in Farbe gespeicherten VZ vorher nach Grau konvertiert und so eingefügt")>
  <Category("Datenbankverbindung")>
  Public Shared Property QueryFromDB_convertToGrey() As Boolean
    Get
      Return My.Settings.HMapVerk_QueryfromDB_convertToGrey
    End Get
    Set(ByVal value As Boolean)
      ' Each change is written to disk at once, as are the other database options.
      My.Settings.HMapVerk_QueryfromDB_convertToGrey = value
      My.Settings.Save()
    End Set
  End Property

  ''' <summary>
  ''' Bei Speichern in der DB, nur farbige VZ speichern
  ''' </summary>
  <DisplayName("Bei Speichern nur farbige VZ sichern")>
  <Description("TRUE: Nur farbige VZ werden gesichert, alle grauen (Naturstand) bleiben vom Speichern ausgeschlossen")>
  <Category("Datenbankverbindung")>
  Public Shared Property SaveToDB_onlyColor() As Boolean
    Get
      Return My.Settings.HMapVerk_SaveToDB_onlyColor
    End Get
    Set(ByVal value As Boolean)
      My.Settings.HMapVerk_SaveToDB_onlyColor = value
      My.Settings.Save()
    End Set
  End Property

  ''' <summary>
  ''' Bei Löschen nur Endzeit in der DB setzen
  ''' </summary>
  <DisplayName("Bei Löschen nur Markierung in DB")>
  <Description("TRUE: in der Datenbank wird nur 'als gelöscht markiert' aber nicht aus der Datenbank gelöscht, FALSE: das VZ wird aus DB entgültig gelöscht")>
  <Category("Datenbankverbindung")>
  Public Shared Property DeleteFromDB_byEndDate() As Boolean
    Get
      Return My.Settings.HMapVerk_DeleteFromDB_byEndDate
    End Get
    Set(ByVal value As Boolean)
      My.Settings.HMapVerk_DeleteFromDB_byEndDate = value
      My.Settings.Save()
    End Set
  End Property

  ''' <summary>
  ''' Datenbank - Benutzername
  ''' </summary>
  <Browsable(False)>
  Public Shared ReadOnly Property DBConn_UserName() As String
    Get
      Return My.Settings.DBConn_UserName
    End Get
  End Property

  ''' <summary>
  ''' Datenbank - Benutzerpasswort
  ''' </summary>
  <Browsable(False)>
  Public Shared ReadOnly Property DBConn_UserPWD() As String
    Get
      Return My.Settings.DBConn_UserPWD
    End Get
  End Property

  ''' <summary>
  ''' Datenbank - Connectionstring
  ''' </summary>
  <Browsable(False)>
  Public Shared ReadOnly Property DBConn_ConnectionString() As String
    Get
      Return My.Settings.DBConn_ConnectionStr
    End Get
  End Property

#End Region

  Public Shared Function IsInstalled() As Boolean
    ' Always reports True.
    Return True
  End Function


End Class
