Imports dalnoNex.DBM
Namespace Global.dalnoNex.IDAO
End Namespace
