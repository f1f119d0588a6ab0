''' <summary>
''' Définit un contrat commun à tout  mécanisme permettant l'échange de données dans un 
''' dataset avec une datasource sous-jacente (via un lecteur de datas). Un dataAdapter assure la
''' mise à jour de données dans un dataset quel que soit la technique de connection utilisée (connectée ou déconnectée)
''' On peut imbriquer dans l'interface un DataAdaptater provenant d'un Provider spécifique (interface
''' ADO.NET) 
''' </summary>
''' <remarks>
''' L'emploi d'un connection est soumis aux règles suivantes : 
''' <p>
'''   -les modifications sont répercutées sur le dataset sous-jacent pendant la phase de transaction 
'''   (erreur possible quand la transaction est exécutée)
''' </p>
''' <p>
'''   - la datasource est "actualisée" quand la transaction est confirmée
''' </p>
''' </remarks>
Public Interface IDataAdapter
   Inherits IDataObject

   ''' <summary>
   ''' The four commands cover reading and writing, and Update chooses among them. Leaving one
   ''' unset limits which row changes can be written.
   ''' </summary>
   Property SelectCommand() As ICommand
   Property UpdateCommand() As ICommand
   Property InsertCommand() As ICommand
   Property DeleteCommand() As ICommand
   ''' <summary>
   ''' This exposes the provider's own ADO.NET adapter that this interface wraps.
   ''' </summary>
   Property NestedDataAdapter() As IDbDataAdapter
   ''' <summary>
   ''' Both return row counts: rows written to the source by Update, rows loaded into the table
   ''' by Fill.
   ''' </summary>
   Function Update(ByVal rows() As IRow) As Integer
   Function Fill(ByVal table As ITable) As Integer
End Interface
