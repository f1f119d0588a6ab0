''' <summary>
''' Cette Interface est le concept principal supportant l'ARCHITECTURE LOGIQUE. Elle contient les datasets et
''' les extensions.
'''  Elle est le point d'entrée clé de la couche touchant aux données.
''' </summary>
Public Interface IWorkspace
    Inherits IObject

    Property Connection(Optional ByVal ConnectionName As String = "") As IConnection
    ReadOnly Property Connections() As System.Collections.Hashtable

    ReadOnly Property Dataset(Optional ByVal DatasetName As String = "") As IDataset
    ''' <summary>
    ''' Returns a connection already held that matches the one given, so equal connections can
    ''' be shared.
    ''' </summary>
    ReadOnly Property ExistingConnection(ByVal connection As IConnection) As IConnection
End Interface
