// Stand-in for the SAMSON.TurboDataSet helper library: an XML dataset and its tables, handing on to System.Data.
using System.Data;
using System.IO;

namespace SAMSON.TurboDataSet
{
    public class CTurboDataSet
    {
        private readonly DataSet m_DataSet = new DataSet();

        public void readXml(string a_path)
        {
            m_DataSet.ReadXml(a_path.Replace('\\', Path.DirectorySeparatorChar));
        }

        /// <summary>The table of that name; null if there is none.</summary>
        public CTurboDataTable getTable(string a_name)
        {
            var table = m_DataSet.Tables[a_name];
            return table == null ? null : new CTurboDataTable(table);
        }
    }

    public class CTurboDataTable
    {
        private readonly DataTable m_Table;

        public CTurboDataTable(DataTable a_table)
        {
            m_Table = a_table;
        }

        public int getRowCount()
        {
            return m_Table.Rows.Count;
        }

        public int indexOfColumn(string a_name)
        {
            return m_Table.Columns.IndexOf(a_name);
        }

        /// <summary>The first row whose column holds the key; -1 if none does.</summary>
        public int findRowIndex(int a_column, string a_key)
        {
            for (int i = 0; i < m_Table.Rows.Count; i++)
                if (a_column >= 0 && m_Table.Rows[i][a_column].ToString() == a_key) return i;
            return -1;
        }

        public string getItem(string a_column, int a_row)
        {
            return m_Table.Rows[a_row][a_column].ToString();
        }
    }
}
