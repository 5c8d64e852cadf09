/*
 * A value type that pairs a dataset name with a workspace name and a validity flag; only setStatus
 * changes the flag, and Clone copies all three into a new instance.
 */
namespace ESRI.PRIREFEN.GISXDE.Config
{
    public struct GXDEDataset
    {
        public string Name;
        public string WorkspaceName;

        public bool isValid
        {
            get { return this.m_isValid; }
        }

        private bool m_isValid;

        public GXDEDataset Clone()
        {
            GXDEDataset dataset = new GXDEDataset();
            dataset.Name = this.Name;
            dataset.WorkspaceName = this.WorkspaceName;
            dataset.setStatus(this.isValid);
            return dataset;
        }

        public void setStatus(bool status)
        {
            this.m_isValid = status;
        }
    }
}
