using System.Collections.Generic;
using System.Data.Common;
using System.Text;

namespace ALDATA
{
    /// <summary>The conditions of a CDataEntity.GetListOf query, on the entity's property names.</summary>
    public class CDataEntityFilter
    {
        private readonly CDataEntity _entity;
        private readonly List<object[]> _expressions = new List<object[]>();

        internal CDataEntityFilter(CDataEntity entity)
        {
            _entity = entity;
        }

        /// <param name="joinWith">How this condition joins the ones before it: Nothing for AND.</param>
        public void AddExpression(CDEExprOperator joinWith, CDataEntityProperty property, CDEExprOperator op, object value)
        {
            _expressions.Add(new object[] { joinWith, property, op, value });
        }

        internal string ToWhere(DbCommand cmd)
        {
            var sb = new StringBuilder();
            foreach (object[] e in _expressions)
            {
                var joinWith = (CDEExprOperator)e[0];
                sb.Append(sb.Length == 0 ? " WHERE " : " " + (joinWith == null ? "AND" : joinWith.Sql) + " ");
                sb.Append("[").Append(_entity.FieldOf(((CDataEntityProperty)e[1]).Name)).Append("] ")
                  .Append(((CDEExprOperator)e[2]).Sql).Append(" ")
                  .Append(CDataEntity.AddParameter(cmd, e[3]));
            }
            return sb.ToString();
        }
    }

    /// <summary>A property of an entity, named as the entity class names it.</summary>
    public class CDataEntityProperty
    {
        public CDataEntityProperty(string name)
        {
            Name = name;
        }

        public string Name { get; private set; }
    }

    /// <summary>An operator of a filter expression.</summary>
    public class CDEExprOperator
    {
        public enum Types { equal, and, or }

        private readonly Types _type;

        public CDEExprOperator(Types type)
        {
            _type = type;
        }

        internal string Sql
        {
            get { return _type == Types.equal ? "=" : _type == Types.and ? "AND" : "OR"; }
        }
    }
}
