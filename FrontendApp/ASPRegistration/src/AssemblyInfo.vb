Imports System.Reflection
Imports System.Runtime.InteropServices

' Allgemeine Informationen über eine Assembly werden über folgende 
' Attributsätze gesteuert. Ändern Sie diese Attributswerte, um die Informationen zu ändern,
' die mit einer Assembly verknüpft sind.

' Überprüfen Sie die Werte der Assemblyattribute
<Assembly: AssemblyTitle("wfASPRegistration")> 
<Assembly: AssemblyDescription("")> 
<Assembly: AssemblyCompany("dorrador International AG")> 
<Assembly: AssemblyProduct("dorrador.FrontendApp")> 
<Assembly: AssemblyCopyright("© 2007 dorrador International AG")> 
<Assembly: AssemblyTrademark("")> 

<Assembly: ComVisible(False)>

'Die folgende GUID ist für die ID der Typbibliothek, wenn dieses Projekt in COM verfügbar gemacht wird.
<Assembly: Guid("6A3F1C87-C4A4-4b6c-9E88-74200802595C")> 

' Versionsinformationen für eine Assembly bestehen aus den vier folgenden Werten:
'
'       Hauptversion
'       Unterversion 
'       Buildnummer
'       Revision
'
' Sie können alle Werte angeben oder die standardmäßige Build- und Revisionsnummer 
' übernehmen, indem Sie "*" eingeben:

<Assembly: AssemblyVersion("3.0.0.0")> 
