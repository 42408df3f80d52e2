/*
 * Builds SELECT statements with SQLQueryBuilder from a list of return fields, joins and where
 * filters. The tests check the SQL text, the order of the positional parameters, that the result
 * does not depend on entry order, and that a join on anything other than equality is refused.
 */
using System;
using System.Xml;
using Solvetix.Core.Data.QueryBuilder;
using Xunit;

public class QueryBuilderTests
{
    /// <summary>
    /// Parses the XML and returns its root element, the form that the FromXml methods take.
    /// </summary>
    static XmlNode Node(string xml)
    {
        var d = new XmlDocument();
        d.LoadXml(xml);
        return d.DocumentElement;
    }

    [Fact]
    public void XmlQueryBecomesSelectWithJoinAndParameters()
    {
        var ret = ReturnValueEntry.FromXml(Node("<ReturnValueEntry tableName='TT_Users'><f tableName='TT_Users' fieldName='UserID'/><f tableName='TT_Roles' fieldName='Name' alias='RoleName'/></ReturnValueEntry>"));
        var users = new FilterEntry("TT_Users", new[] { new CriteriaEntry(CriteriaEnum.Equal, "RoleID") });
        // Left-joins TT_Roles on TT_Users.RoleID = TT_Roles.ID, which pairs the left filter's
        // field with the join's own field.
        var join = new JoinEntry(users, JoinEntry.JoinTypeEnum.Left, "TT_Roles", new[] { new CriteriaEntry(CriteriaEnum.Equal, "ID") });
        var where = FilterEntry.FromXml(Node("<w tableName='TT_Users'><c type='notequal' fieldName='UserName' value='guest'/><c type='equal' fieldName='RoleID' value='4'/></w>"));
        var qb = new SQLQueryBuilder(ret, new[] { join, where });

        string sql = qb.CreateQuery();

        Assert.Equal("SELECT TT_Users.UserID , TT_Roles.Name  as RoleName" + Environment.NewLine + "FROM TT_Users"
            + Environment.NewLine + "LEFT OUTER JOIN TT_Roles ON TT_Users.RoleID=TT_Roles.ID"
            + Environment.NewLine + "WHERE TT_Users.UserName<>? AND " + Environment.NewLine + "TT_Users.RoleID=?", sql);
        // Parameters follow the order of the where criteria, and the text '4' comes back as the
        // integer 4.
        Assert.Equal(new object[] { "guest", 4 }, qb.Params.ToArray());
        // A join listed after the where entry gives the same query.
        Assert.Equal(sql, new SQLQueryBuilder(ret, new[] { where, join }).CreateQuery());
    }

    [Fact]
    public void JoinOnOtherThanEqualityIsRefused()
    {
        var left = new FilterEntry("A", new[] { new CriteriaEntry(CriteriaEnum.Equal, "ID") });
        var join = new JoinEntry(left, JoinEntry.JoinTypeEnum.Inner, "B", new[] { new CriteriaEntry(CriteriaEnum.LessThan, "ID") });
        var ret = ReturnValueEntry.FromXml(Node("<r tableName='A'><f tableName='A' fieldName='ID'/></r>"));
        // A LessThan criterion in a join makes CreateQuery throw InvalidOperationException.
        Assert.Throws<InvalidOperationException>(() => new SQLQueryBuilder(ret, new FilterEntry[] { join }).CreateQuery());
    }
}
