// Stand-in for the maker's unit conversion (JALDETO.Conversion.CUnitConversion): converts values between FF unit
// codes, with the factors of the unit tables in the data model (XMLData/DTMDataModel.xml, one table per quantity
// with columns Code, Text, Factor = size of the unit in the table's base unit).
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using IKS.DTM.PrivateFunctions;

namespace JALDETO.Conversion
{
    public static class CUnitConversion
    {
        /// <summary>args(0) unit table, args(1) new unit, args(2) old unit, args(3..) values converted in place;
        /// afterwards args(2) holds the new unit. Codes not found together in one unit table throw.</summary>
        public static void DoUnitConversion(IFunctionArgument[] a_args, IAppEnvironment a_env)
        {
            int newUnit = a_args[1].IntValue, oldUnit = a_args[2].IntValue;
            if (newUnit != oldUnit)
            {
                var model = new DataSet();
                model.ReadXml(Path.Combine(a_env.AppPath, "XMLData", "DTMDataModel.xml"));
                var factors = model.Tables.Cast<DataTable>().Where(t => t.Columns.Contains("Code") && t.Columns.Contains("Factor"))
                    .Select(t => new { Old = Factor(t, oldUnit), New = Factor(t, newUnit) })
                    .FirstOrDefault(f => f.Old != null && f.New != null);
                if (factors == null)
                    throw new ArgumentException("No unit conversion from unit " + oldUnit + " to unit " + newUnit + ".");
                for (int i = 3; i < a_args.Length; i++)
                    a_args[i].DoubleValue = a_args[i].DoubleValue * factors.Old.Value / factors.New.Value;
            }
            a_args[2].IntValue = newUnit;
        }

        private static double? Factor(DataTable a_table, int a_code)
        {
            var row = a_table.Rows.Cast<DataRow>().FirstOrDefault(r => r["Code"].ToString().Trim() == a_code.ToString());
            return row == null ? (double?)null : double.Parse(row["Factor"].ToString(), CultureInfo.InvariantCulture);
        }
    }
}
