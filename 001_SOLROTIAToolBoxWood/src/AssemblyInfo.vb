Imports System.Reflection
Imports System.Runtime.InteropServices

' Allgemeine Informationen über eine Assembly werden über die folgenden 
' Attribute gesteuert. Ändern Sie diese Attributwerte, um die Informationen zu ändern,
' die einer Assembly zugeordnet sind.

' Anzeigename
<Assembly: AssemblyTitle("SOLROTIA.ToolBox.Wood")> 
' Kurzbeschreibung
<Assembly: AssemblyDescription("Holzmodul ToolBox")> 
' Für die Anzeige der COM-Technologie
<Assembly: ComVisible(False)> 
'Die folgende GUID ist für die ID der Typbibliothek, wenn dieses Projekt einer COM-Komponente verfügbar gemacht wird.
<Assembly: Guid("acc94d76-9c25-4b40-9245-c860d5b4bfb9")> 

' Versionsinformationen für eine Assembly bestehen aus den folgenden vier Werten:
'
'      Hauptversion
'      Nebenversion 
'      Buildnummer
'      Revision
'
' Sie können alle Werte angeben oder mithilfe von "*" die Standardbuild- und Revisionsnummer übernehmen.

'Angepasste Eigenschaften - zweistellige Builds
<Assembly: AssemblyMajorVersion(1)>
<Assembly: AssemblyMinorVersion(0)>
<Assembly: AssemblyBuildNumber(0)>
<Assembly: AssemblyRevisionNumber("*")>


'In diesem Block werden die Ziel-Frameworks defininiert.
#If NET_45 Then
<Assembly: Global.System.Runtime.Versioning.TargetFramework(".NETFramework,Version=v4.5", FrameworkDisplayName:=".NET Framework 4.5")>
#End If
