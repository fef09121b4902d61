/*
 * Builds SQL text fragments for DbBuilder: a column definition for a mapped member, and a
 * comma-joined list of key column names.
 */
using System;
using System.Data.Linq.Mapping;

namespace valvivex.Support.DbSync
{
    internal class ScriptHelper
    {
        /// <summary>
        /// Length used for nvarchar columns of string members that carry no explicit DbType; as a
        /// mutable static, any change affects every later call.
        /// </summary>
        public static string DEF_STRING_LENGTH = "4000";

        /// <summary>
        /// An explicit DbType is used verbatim; otherwise the CLR type is mapped, and types outside
        /// the list, such as char? or byte[], throw ApplicationException.
        /// </summary>
        public static string Column(MetaDataMember member)
        {
            string columnType;

            if (!string.IsNullOrEmpty(member.DbType))
                columnType = member.DbType;
            else if (member.Type == typeof(string))
                columnType = string.Format("nvarchar({0})", DEF_STRING_LENGTH);
            else if (member.Type == typeof(char))
                columnType = "nchar";
            else if (member.Type == typeof(Boolean) || member.Type == typeof(Boolean?))
                columnType = "bit";
            else if (member.Type == typeof(DateTime) || member.Type == typeof(DateTime?))
                columnType = "datetime";
            else if (member.Type == typeof(decimal) || member.Type == typeof(decimal?))
                columnType = "numeric";
            else if (member.Type == typeof(double) || member.Type == typeof(double?))
                columnType = "float";
            else if (member.Type == typeof(Single) || member.Type == typeof(Single?))
                columnType = "real";
            else if (member.Type == typeof(Guid))
                columnType = "uniqueidentifier";
            else if (member.Type == typeof(Int16) || member.Type == typeof(Int16?))
                columnType = "smallint";
            else if (member.Type == typeof(Int32) || member.Type == typeof(Int32?))
                columnType = "int";
            else if (member.Type == typeof(long) || member.Type == typeof(long?))
                columnType = "bigint";
            else
                throw new ApplicationException("Tipo non gestito " + member.Type.ToString());


            // The primary-key slot is empty for other columns, and Trim removes the trailing space
            // this leaves: a nullable string member Name gives "Name nvarchar(4000) NULL".
            string column = string.Format("{0} {1} {2} {3}",
                member.MappedName,
                columnType,
                member.CanBeNull ? "NULL" : "NOT NULL",
                member.IsPrimaryKey ? "PRIMARY KEY" : string.Empty);

            return column.Trim();
        }

        /// <summary>
        /// Returns an empty string for null input and joins names without spaces, so {"A","B"}
        /// gives "A,B".
        /// </summary>
        public static string ConcatWithComma(string[] items)
        {
            string result = string.Empty;
            if (items == null)
                return result;

            foreach (var item in items)
            {
                result += (string.IsNullOrEmpty(result) ? string.Empty : ",") + item;
            }
            return result;
        }

    }
}
