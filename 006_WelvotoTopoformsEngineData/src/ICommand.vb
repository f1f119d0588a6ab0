''' <summary>
''' Définit un contrat commun à toutes les commandes devant être utilisé pour exécuter
''' une instruction SQL sur une datasource. Une commande représente une "passerelle" devant être utilisé dans la 
''' préparation ou l'exécution d'une instruction SQL telle que "Select", "Update", ... 
''' Elle définit l'instruction à exécuter et est composée d'un ou plusieurs paramètre d'instruction.
''' On peut imbriquer dans l'interface une commande provenant d'un Provider spécifique (interface
''' ADO.NET) 
''' </summary>
''' <remarks>
''' L'emploi d'une commande est soumis aux règles suivantes : 
''' <list>
''' <item>toutes les modifications faites sur la commande ne sont pas comptabilisé
''' tant que les modifications n'ont pas été confirmées.</item>
''' </list>
''' </remarks>
Public Interface ICommand
    Inherits IDataObject
    Property NestedCommand() As IDbCommand
#Region "Implementation du pattern command"
    ''' <summary>
    ''' The overloads differ only in where the statement's values come from: nothing, a row, or
    ''' a Hashtable. Per AddWhereClause, an extra where clause added with AutoRemoveAfterExecute
    ''' True is dropped again after an Execute call.
    ''' </summary>
    Overloads Function ExecuteNonQuery() As Integer
    Overloads Function ExecuteNonQuery(ByVal pRow As IRow) As Integer
    Overloads Function ExecuteNonQuery(ByVal pValues As Hashtable) As Integer
    Overloads Function ExecuteReader() As IDataReader
    Overloads Function ExecuteReader(ByVal pRow As IRow) As IDataReader
    Overloads Function ExecuteReader(ByVal pValues As Hashtable) As IDataReader
    ''' <summary>
    ''' The caller owns the returned reader and should close it. With
    ''' CommandBehavior.CloseConnection, closing the reader also closes its connection.
    ''' </summary>
    Overloads Function ExecuteReader(ByVal behavior As System.Data.CommandBehavior) As IDataReader
    Overloads Function ExecuteReader(ByVal pRow As IRow, ByVal behavior As System.Data.CommandBehavior) As IDataReader
    Overloads Function ExecuteReader(ByVal pValues As Hashtable, ByVal behavior As System.Data.CommandBehavior) As IDataReader
    ''' <summary>
    ''' The result comes back as Object, so callers must cast it. They must also allow for both
    ''' Nothing and DBNull.
    ''' </summary>
    Overloads Function ExecuteScalar() As Object
    Overloads Function ExecuteScalar(ByVal pRow As IRow) As Object
    Overloads Function ExecuteScalar(ByVal pValues As Hashtable) As Object
#End Region
    ''' <summary>
    ''' Retourne ou définit la connexion à la datasource par cette commande
    ''' </summary>
    Property Connection() As IConnection
    ''' <summary>
    ''' Ajoute la clause <paramref name="WhereClause"/> à la clause where
    ''' d'exécution de la commande. Le boolean <paramref name="AutoRemoveAfterExecute"/> si VRAI
    ''' indique que la clauseWhere devra être enlevée une fois exécutée. Un faux signifie
    ''' que vous devez vous même enlever la clause avec la methode <see cref="RemoveWhereClause"/>
    ''' </summary>
    ''' <remarks>
    ''' Les clauseWhere supplémentaires doivent être une condition valide de SQL.<p></p>
    ''' Les clauseWhere ne modifient pas la clauseWhere original. Ceci permet d'expliquer le
    ''' code suivant:
    ''' <code>
    ''' ....
    ''' Select("value>=4000000")
    ''' ....
    ''' Select("value=10000")
    ''' </code>
    ''' L'appel à <see cref="Select"/> va afficher chaque fois<br/>
    ''' <c>select(value>=1000) and value= 10000</c>
    ''' </remarks>
    Sub AddWhereClause(ByVal WhereClause As String, Optional ByVal AutoRemoveAfterExecute As Boolean = True)
    ''' <summary>
    ''' Enlève la clauseWhere de la commande (cette clauseWhere est appliquée une seule fois)
    ''' La clauseWhereComplète ne peut être enlevée automatiquement (à la fin du Select). Dans 
    ''' ce cas, vous devez vous-même l'enlever avec cette methode.
    ''' </summary>
    Sub RemoveWhereClause()
End Interface
