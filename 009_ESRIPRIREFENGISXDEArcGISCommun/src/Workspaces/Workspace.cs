using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.XPath;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.GeoDatabaseDistributed;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.DataSourcesGDB;
using ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.ConnectionParams;

namespace ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces
{
    /// <summary>
    /// Base class of the geodatabase workspaces
    /// </summary>
    public class Workspace
    {
        /// <summary>The ArcGIS workspace object</summary>
        // A geodatabase instance
        private IWorkspace m_IWorkspace;
        /// <summary>Status of each entity </summary>
        private OperationSteps m_Steps = new OperationSteps();

        /// <summary>Constructor</summary>
        internal Workspace()
        { }

        /// <summary>The ArcGIS workspace object</summary>
        public IWorkspace IWorkspace
        {
            get
            {
                return m_IWorkspace;
            }
            set
            {
                m_IWorkspace = value;
            }
        }
        /// <summary>Status of each entity </summary>
        public OperationSteps Steps
        {
            get { return m_Steps; }
        }

        #region Export Methods
        /// <summary>Creates the xml data file containing the data for a given set of entities/datasets</summary>
        /// <param name="iNames">List of entities/datasets</param>
        /// <param name="datasetnames">IEnumDatasetName object containing the entities/datasets</param>
        /// <returns>Path to the xml data file</returns>
        private string ExportDatasets(List<IName> iNames, IEnumDatasetName datasetnames)
        {
            try
            {

                IDataExtraction dataExtraction = new DataExtractionClass();
                IXMLReplicaDescription miXMLRepDesc = new ReplicaDescriptionClass();
                // GetTempFileName creates an empty file, and ".xml" is then added to that name, so
                // the extraction writes to a second path and the empty file stays behind.
                string miXMLFile = System.IO.Path.GetTempFileName();
                miXMLFile += ".xml";

                // create the dataset names to extract from the map
                // EnumName for source datasets limits the scope of the desc to the selected layers in the map
                IEnumNameEdit desc = new NamesEnumeratorClass();
                datasetnames.Reset();
                // Every name from the enumerator is added to the description, but only the names
                // in iNames are included in the extract.
                for (IDatasetName var = datasetnames.Next(); var != null; var = datasetnames.Next())
                { desc.Add((IName)var); }
                miXMLRepDesc.Init2((IEnumName)desc, miXMLFile, true, false, esriDataExtractionType.esriDataExtractionTypeAll);

                IReplicaDescription2 miRepDesc = (IReplicaDescription2)miXMLRepDesc;
                IReplicaFilterDescriptionEdit filterDescrip = (IReplicaFilterDescriptionEdit)miRepDesc;

                // Set all tables Excluded = true
                for (int i = 0; i < miRepDesc.TableNameCount; i++)
                {
                    // Every table starts out excluded; only tables found in iNames are included
                    // again below.
                    miRepDesc.set_TableExcluded(i, true);
                }

                // Set selected layers to included with all their rows
                foreach (IName item in iNames)
                {
                    int j = miRepDesc.FindTable(item);
                    // FindTable returns a negative index for a name that is not in the
                    // description, and such names are skipped.
                    if (j >= 0)
                    {
                        filterDescrip.set_RowsType(j, esriRowsType.esriRowsTypeAll);
                        miRepDesc.set_TableExcluded(j, false);
                    }
                }

                //add datasets to export
                dataExtraction.Extract(miRepDesc, true);

                return miXMLFile;
            }
            catch (System.Runtime.InteropServices.COMException COMex)
            {
                throw new System.Exception(String.Format("Checkin errored: {0}, Error Code: {1}", COMex.Message, COMex.ErrorCode), COMex);
            }
            catch (System.Exception ex)
            {
                throw new System.Exception(String.Format("Checkin errored: {0}", ex.Message), ex);
            }
        }

        /// <summary>Prints the status of repicated tables</summary>
        /// <param name="replicaDesc">The replica description</param>
        private void PrintTableStatus(IReplicaDescription2 replicaDesc)
        {
            for (int i = 0; i < replicaDesc.TableNameCount; i++)
            {
                IName iName = replicaDesc.get_TableName(i);
                // Opening each name can be slow, and it throws if the dataset cannot be opened.
                Object fsName = iName.Open();
                if (fsName is IDataset)
                {
                    IDataset pDataset = (IDataset)fsName;
                    Console.Write(pDataset.Name + ": " + pDataset.Type + " isExcluded:" + replicaDesc.get_TableExcluded(i) + "\n");
                }
                else
                {
                    Console.Write("IFS is null: " + i + "\n");
                }
            }
        }

        /// <summary>Creates the xml data file containing the data the given IEnumName object (controls scope of replica)</summary>
        /// <param name="enumNames">The list of entities/data sets to include in xml data file</param>
        /// <returns>Xml data file containing with the data from the list of entities</returns>
        private string ExportDatasets(IEnumName enumNames)
        {
            try
            {
                IDataExtraction dataExtraction = new DataExtractionClass();
                IXMLReplicaDescription miXMLRepDesc = new ReplicaDescriptionClass();
                string miXMLFile = System.IO.Path.GetTempFileName();
                miXMLFile += ".xml";
                // set all tables to included and
                // EnumName for source datasets limits the scope of the desc to the selected dataset
                miXMLRepDesc.Init2(enumNames, miXMLFile, false, false, esriDataExtractionType.esriDataExtractionTypeAll);
                IReplicaDescription2 miRepDesc = (IReplicaDescription2)miXMLRepDesc;
                dataExtraction.Extract(miRepDesc, true);
                return miXMLFile;
            }
            catch (System.Runtime.InteropServices.COMException COMex)
            {
                throw new System.Exception(String.Format("Checkin errored: {0}, Error Code: {1}", COMex.Message, COMex.ErrorCode), COMex);
            }
            catch (System.Exception ex)
            {
                throw new System.Exception(String.Format("Checkin errored: {0}", ex.Message), ex);
            }
        }

        /// <summary>Creates the xml data file containing the data for a given set of entities/datasets</summary>
        /// <param name="enumNameMapping">IEnumNameMapping object containing the the target datasets for importing</param>
        /// <returns>Xml data file containing with the data from the list of entities</returns>
        private string ExportDatasets(IEnumNameMapping enumNameMapping)
        {
            // With no workspace open, this returns null, and the public wrappers then leave their
            // ref argument unchanged.
            if (m_IWorkspace == null)
            {
                return null;
            }

            //create temp file
            string miXMLFile = System.IO.Path.GetTempFileName();
            miXMLFile += ".xml";

            //export to temp file using gdbimporter/exporter
            IGdbXmlExport exporter = new GdbExporterClass();
            // The output file is read by the public wrappers, so it must exist when this call
            // returns.
            exporter.ExportDatasets(enumNameMapping, miXMLFile, false, false, false);

            //return temp 
            return miXMLFile;
        }
        #endregion

        #region Export Methods (Available to outside code)
        /// <summary>Creates the xml data file containing the data for a given set of entities/datasets</summary>
        /// <param name="enumNameMapping">IEnumNameMapping object containing the the target datasets for importing</param>
        /// <returns>Xml data file representing the data from the list of entities</returns>
        public void ExportDatasets(IEnumNameMapping enumNameMapping, ref XmlDocument XmDS)
        {
            string sFile = ExportDatasets(enumNameMapping);
            if (sFile == null)
            { return; }
            XmDS = new XmlDocument();
            XmDS.Load(sFile);

        }

        /// <summary>Creates the xml data file containing the data the given IEnumName object (controls scope of replica)</summary>
        /// <param name="enumNames">The list of entities/data sets to include in xml data file</param>
        /// <returns>Xml data file representing the specified data</returns>
        public void ExportDatasets(IEnumName enumNames, ref XmlDocument XmDS)
        {
            string sFile = ExportDatasets(enumNames);
            if (sFile == null)
            { return; }
            XmDS = new XmlDocument();
            XmDS.Load(sFile);
        }

        /// <summary>Creates the xml data file containing the data for a given set of entities/datasets</summary>
        /// <param name="iNames">List of entities/datasets</param>
        /// <param name="datasetnames">IEnumDatasetName object containing the entities/datasets</param>
        /// <returns>Xml data file representing the specified data</returns>
        public void ExportDatasets(List<IName> iNames, IEnumDatasetName datasetnames, ref XmlDocument XmDS)
        {
            // No null check is needed here, because the private overload always returns a path or
            // throws.
            string sFile = ExportDatasets(iNames, datasetnames);

            XmDS = new XmlDocument();
            XmDS.Load(sFile);
        }
        #endregion

        #region Export Methods (Available to outside code)
        /// <summary>Creates the xml data file containing the data for a given set of entities/datasets</summary>
        /// <param name="enumNameMapping">IEnumNameMapping object containing the the target datasets for importing</param>
        /// <returns>Xml data file representing the specified data</returns>
        public void ExportDatasets(IEnumNameMapping enumNameMapping, ref XPathDocument XPathDS)
        {
            string sFile = ExportDatasets(enumNameMapping);
            if (sFile == null)
            { return; }
            XPathDS = new XPathDocument(sFile);
        }

        /// <summary>Creates the xml data file containing the data the given IEnumName object (controls scope of replica)</summary>
        /// <param name="enumNames">The list of entities/data sets to include in xml data file</param>
        /// <returns>Xml data file representing the specified data</returns>
        public void ExportDatasets(IEnumName enumNames, ref XPathDocument XPathDS)
        {
            string sFile = ExportDatasets(enumNames);
            if (sFile == null)
            { return; }
            XPathDS = new XPathDocument(sFile);
        }

        /// <summary>Creates the xml data file containing the data for a given set of entities/datasets</summary>
        /// <param name="iNames">List of entities/datasets</param>
        /// <param name="datasetnames">IEnumDatasetName object containing the entities/datasets</param>
        /// <returns>Xml data file representing the specified data</returns>
        public void ExportDatasets(List<IName> iNames, IEnumDatasetName datasetnames, ref XPathDocument XPathDS)
        {
            string sFile = ExportDatasets(iNames, datasetnames);
            if (sFile == null)
            { return; }
            XPathDS = new XPathDocument(sFile);
        }
        #endregion

        #region Export Methods (Available to outside code)
        /// <summary>Creates the xml data file containing the data for a given set of entities/datasets</summary>
        /// <param name="enumNameMapping">IEnumNameMapping object containing the the target datasets for importing</param>
        /// <returns>Xml data file representing the specified data</returns>
        public void ExportDatasets(IEnumNameMapping enumNameMapping, ref string fileLoc)
        {
            string sFile = ExportDatasets(enumNameMapping);
            if (sFile == null)
            { return; }
            fileLoc = sFile;
        }

        /// <summary>Creates the xml data file containing the data the given IEnumName object (controls scope of replica)</summary>
        /// <param name="enumNames">The list of entities/data sets to include in xml data file</param>
        /// <returns>Xml data file representing the specified data</returns>
        public void ExportDatasets(IEnumName enumNames, ref string fileLoc)
        {
            string sFile = ExportDatasets(enumNames);
            if (sFile == null)
            { return; }
            fileLoc = sFile;
        }

        /// <summary>Creates the xml data file containing the data for a given set of entities/datasets</summary>
        /// <param name="iNames">List of entities/datasets</param>
        /// <param name="datasetnames">IEnumDatasetName object containing the entities/datasets</param>
        /// <returns>Xml data file representing the specified data</returns>
        public void ExportDatasets(List<IName> iNames, IEnumDatasetName datasetnames, ref string fileLoc)
        {
            string sFile = ExportDatasets(iNames, datasetnames);
            if (sFile == null)
            { return; }
            fileLoc = sFile;
        }
        #endregion

        #region Import Methods
        /// <summary>Imports an xml data file</summary>
        /// <param name="xmlLocation">Path to the xml file</param>
        public void ImportXml(string xmlLocation)
        {
            //Cast the input workspace as IDataset to retrieve the workspace name
            IDataset worksPaceDS = (IDataset)m_IWorkspace;
            IName worksPaceName = worksPaceDS.FullName;
            //Create GdbImporter class
            IGdbXmlImport xmlImport = new GdbImporterClass();

            IConnectionPointContainer connectionPointContainer = (IConnectionPointContainer)xmlImport;
            OperationProgressHelper operationProgressHelper = new OperationProgressHelper(connectionPointContainer);

            // The existing listener is copied onto the helper's steps before m_Steps is replaced,
            // so subscribers keep receiving events during the import.
            operationProgressHelper.Steps.StepChangedEvent = m_Steps.StepChangedEvent;
            m_Steps = operationProgressHelper.Steps;

            //Generate the Master Name Mappings for this import
            IEnumNameMapping nameMappingEnum = null;
            // A true result means there are name conflicts; only then are target names changed
            // below.
            bool conflictsResult = xmlImport.GenerateNameMapping(xmlLocation, m_IWorkspace, out nameMappingEnum);

            //Implement any name conflict resolution rules here
            if (conflictsResult)
            {
                nameMappingEnum.Reset();
                INameMapping nameMapping = null;
                // Start with the top level - Master Datasets (feature datasets)
                while ((nameMapping = nameMappingEnum.Next()) != null)
                {
                    // See if there are any conflicts for the top level Master Dataset (feature dataset)
                    if (nameMapping.NameConflicts)
                    {
                        // Conflicting names are replaced with a name suggested against the target
                        // workspace. Non-conflicting names keep their source names.
                        nameMapping.TargetName = nameMapping.GetSuggestedName(worksPaceName);
                    }

                    // Now evaluate the children for this level
                    IEnumNameMapping childrenNameMapping = nameMapping.Children;
                    if (childrenNameMapping != null)
                    {
                        childrenNameMapping.Reset();
                        INameMapping childNameMapping = null;
                        // Evaluate conflicts for all of the child objects of this master dataset
                        while ((childNameMapping = childrenNameMapping.Next()) != null)
                        {
                            // See if there are any conflicts for the child object
                            if (childNameMapping.NameConflicts)
                            {
                                childNameMapping.TargetName = childNameMapping.GetSuggestedName(worksPaceName);
                            }
                        }
                    }
                }
            }

            //Import the specified datasets into the input workspace. Do not create a subdirectory for the BLOB field contents of each row - default sub-directory
            xmlImport.ImportWorkspace(xmlLocation, nameMappingEnum, m_IWorkspace, false);
        }
        #endregion
    }
}
