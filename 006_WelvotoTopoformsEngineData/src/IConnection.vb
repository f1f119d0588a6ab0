''' <summary>
''' Définit un contrat commun à tout Connection (Connection Oracle, Access,...)
''' On peut imbriquer les dans l'interface un Connection provenant d'un Provider spécifique (interface
''' ADO.NET) 
''' </summary>
''' <remarks>
''' L'emploi d'une connection est soumis aux règles suivantes : 
''' <p>
'''   - aucune donnée associée à cette connection n'est modifiée tant que la connection n'est pas ouverte
''' </p>
''' </remarks>
Public Interface IConnection
   Inherits IDataObject

   ReadOnly Property Name() As String
   ReadOnly Property IsEditing() As Boolean
   ReadOnly Property IsOpen() As Boolean
   Property ConnectionString() As String

   Sub Open()
   Function IsEqual(ByVal connection As IConnection) As Boolean
   ''' <summary>
   ''' Each BeginTransaction should end in exactly one CommitTransaction or RollbackTransaction.
   ''' The remarks say no data changes before Open.
   ''' </summary>
   Sub BeginTransaction()
   Sub CommitTransaction()
   Sub RollbackTransaction()
End Interface
