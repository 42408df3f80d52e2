namespace Solvetix.Core.Data.QueryBuilder{public enum CriteriaEnum{NotSpecified=0,Equal,NotEqual,GreaterThan,GreaterThanEqual,LessThan,LessThanEqual,In}}
