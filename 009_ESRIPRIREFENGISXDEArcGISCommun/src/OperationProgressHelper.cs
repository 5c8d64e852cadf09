using System;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.PRIREFEN.GISXDE.ArcGISCommun
{
    /// <summary>
    /// This class is an adapter for monitoring the progress of the import/export process.  When feature classes are 
    /// importer or exported, keep track of overall progress
    /// </summary>
    public class OperationProgressHelper : IFeatureProgress
    {
        /// <summary>Number of features being processed</summary>
        private int featureCount;
        /// <summary>Number of features per step</summary>
        private int stepValue;
        /// <summary>Name of the feature class being processed</summary>
        private string currentProcessedEntity = "";
        /// <summary>Holds the status of each operation step</summary>
        private OperationSteps steps = new OperationSteps();

        /// <summary>Constructor.  The class implements the IFeatureProgress interface,
        /// and communicates with the GdbExporterClass and GdbImporterClass class (in the adapter to the IFeatureProgress interface) </summary>
        /// <param name="connectionPointContainer">Instance of a class that implements IConnectionPointContainer</param>
        public OperationProgressHelper(IConnectionPointContainer connectionPointContainer)
        {
            // The container is expected to be a geodatabase XML importer or exporter; the helper
            // subscribes itself to its progress events here.
            IEnumConnectionPoints connectionPoints = null;
            connectionPointContainer.EnumConnectionPoints(out connectionPoints);

            // Find the IFeatureProgress connection point.
            connectionPoints.Reset();
            IConnectionPoint connectionPoint = null;
            Guid featureProgressGuid = typeof(IFeatureProgress).GUID;
            uint fetched = 0;

            // Connection points are fetched one at a time; a null result means the enumeration is
            // exhausted.
            connectionPoints.RemoteNext(1, out connectionPoint, out fetched);

            Guid connectionInterface;
            while (connectionPoint != null)
            {
                connectionPoint.GetConnectionInterface(out connectionInterface);

                // Only the connection point whose interface matches IFeatureProgress is used; all
                // other connection points are skipped.
                if (connectionInterface == featureProgressGuid)
                    break;

                connectionPoints.RemoteNext(1, out connectionPoint, out fetched);
            }

            // Reaching here with null means no matching connection point was found, so the object
            // would never receive progress calls.
            if (connectionPoint == null)
                throw new ArgumentException("An IFeatureProgress connection point could not be found.");

            uint cookie = 0;
            // The cookie is not kept, so this subscription is never removed and lasts as long as
            // the source object holds it.
            connectionPoint.Advise(this, out cookie);
        }

        /// <summary>The status information for each entity in the workspace</summary>
        public OperationSteps Steps
        {
            get { return steps; }
        }

        /// <summary>Assigns the feature class name</summary>
        public string FeatureClassName
        {
            set
            {
                OperationStep step = null;
                // The first time a name is seen, a step is only created; no count is flushed and
                // the current entity is not switched.
                if (!steps.Contains(value))
                {
                    step = new OperationStep();
                    step.Entity = value;
                    step.Operation = "Entity created.";
                    steps.Add(step);
                }
                else
                {
                    // On a repeat name, the running count of the entity being processed is first
                    // saved as its final count, then counting restarts at zero for the new name.
                    if (currentProcessedEntity.Length > 0)
                        steps.SetCount(currentProcessedEntity, featureCount);

                    // update status
                    currentProcessedEntity = value;
                    // Counting restarts here, so a count saved by SetCount covers one entity only.
                    featureCount = 0;
                }
            }
        }

        /// <summary>Not currently used</summary>
        public bool IsCancelled
        {
            get { return false; }
        }

        /// <summary>Not currently used</summary>
        public int MaxFeatures
        {
            set { }
        }

        /// <summary>Not currently used</summary>
        public int MinFeatures
        {
            set { }
        }

        /// <summary>Not currently used</summary>
        public int Position
        {
            set { }
        }

        /// <summary>Indicates the status of each operation step</summary>
        public void Step()
        {
            // Each step adds StepValue features, for example StepValue 100 after three steps gives
            // 300.
            featureCount += stepValue;
            // This updates the count without raising StepChanged, so listeners hear of counts only
            // through SetCount.
            steps.Inrement(currentProcessedEntity, featureCount);
        }

        /// <summary>Number of features added to the count on each step</summary>
        public int StepValue
        {
            set { this.stepValue = value; }
        }
    }
}
