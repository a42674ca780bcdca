' Stand-in for the COM+ catalogue (COMAdmin.COMAdminCatalog, reached by CreateObject through its
' ProgId): the COM+ applications and their components' ProgIDs, kept in one file,
' %Windir%\Registration\ComPlusCatalog.xml.
Imports System.Runtime.InteropServices

Namespace Global.COMAdmin

    <ProgId("COMAdmin.COMAdminCatalog")>
    Public Class COMAdminCatalog

        Public Shared Function CatalogPath(Optional ByVal windowsFolder As String = Nothing) As String
            Return Path.Combine(If(windowsFolder, Environment.GetEnvironmentVariable("Windir")), "Registration", "ComPlusCatalog.xml")
        End Function

        ''' <summary>The product's COM+ application "CylaTia" with the components its Bin folder
        ''' registers.</summary>
        Public Shared Sub Seed(ByVal root As String)
            Dim bin As String = Path.Combine(StandInMachine.ProductFolder(root), "Bin")
            Dim app As New XElement("application", New XAttribute("name", "CylaTia"), New XAttribute("key", Guid.NewGuid().ToString("B")))
            For Each component As String In {"MEAIPO", "MEAISM", "MEAIMS"}
                app.Add(New XElement("component", New XAttribute("progId", "CylaTia." & component & ".1"), New XAttribute("dll", Path.Combine(bin, component & ".DLL"))))
            Next
            Dim file As String = CatalogPath(StandInMachine.WindowsFolder(root))
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            Call New XDocument(New XElement("catalog", app)).Save(file)
        End Sub

        Public Function GetCollection(ByVal collectionName As String) As COMAdminCatalogCollection
            Return New COMAdminCatalogCollection(collectionName, Nothing)
        End Function
    End Class

    Public Class COMAdminCatalogCollection
        Implements IEnumerable

        Private ReadOnly mName As String
        Private ReadOnly mParentKey As String
        Private ReadOnly mItems As New List(Of COMAdminCatalogObject)

        Friend Sub New(ByVal name As String, ByVal parentKey As String)
            mName = name
            mParentKey = parentKey
        End Sub

        ''' <summary>Reads the collection from the catalogue file.</summary>
        Public Sub Populate()
            mItems.Clear()
            Dim catalog As XDocument = XDocument.Load(COMAdminCatalog.CatalogPath())
            Select Case mName
                Case "Applications"
                    For Each app As XElement In catalog.Root.Elements("application")
                        mItems.Add(New COMAdminCatalogObject(app.@name, app.@key))
                    Next
                Case "Components"
                    For Each app As XElement In catalog.Root.Elements("application").Where(Function(a) a.@key = mParentKey)
                        For Each component As XElement In app.Elements("component")
                            ' Both Name and Key are the ProgID here, whereas in the COM+ catalogue
                            ' a component's Key is its CLSID.
                            mItems.Add(New COMAdminCatalogObject(component.@progId, component.@progId))
                        Next
                    Next
                Case Else
                    Throw New COMException("Unknown collection " & mName)
            End Select
        End Sub

        Public Function GetCollection(ByVal collectionName As String, ByVal key As String) As COMAdminCatalogCollection
            Return New COMAdminCatalogCollection(collectionName, key)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function
    End Class

    Public Class COMAdminCatalogObject
        Public ReadOnly Property Name As String
        Public ReadOnly Property Key As String

        Friend Sub New(ByVal name As String, ByVal key As String)
            Me.Name = name
            Me.Key = key
        End Sub
    End Class

End Namespace
