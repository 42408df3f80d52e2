namespace Solvetix.Core.Data.QueryBuilder{public partial class ReturnValueEntry{public ReturnValueEntry(string tableName,CriteriaEntry[] critList):base(tableName,critList){}}}
