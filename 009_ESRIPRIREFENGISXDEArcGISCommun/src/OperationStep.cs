using System;
using System.Collections.ObjectModel;

namespace ESRI.PRIREFEN.GISXDE.ArcGISCommun
{
    /// <summary>
    /// This classes holds the status of an individual operation
    /// </summary>
    public class OperationStep
    {
        /// <summary>Operation description</summary>
        public String Operation = "";      
        /// <summary>Name of feature class or entity being processed</summary>
        public string Entity = "";
        /// <summary>Number of features which have been processed</summary>
        public int Count = -1;

        /// <summary>Constructor.  Initializes the object with default values</summary>
        public OperationStep()
        {
        }
    }
    /// <summary>
    /// Used for communicating the status of each operation step to the main GUI.  Used to keep the user informed of the 
    /// overall process.  Contains a list of the OperationStep objects
    /// </summary>
    public class OperationSteps : Collection<OperationStep>
    {
        /// <summary>Event for communicating the status of each operation step to the main GUI</summary>
        public event EventHandler<OperStepChangedEventArgs> StepChanged;

        /// <summary>
        /// Setting this property replaces every existing subscriber with the single delegate given,
        /// unlike adding a handler with +=.
        /// </summary>
        public EventHandler<OperStepChangedEventArgs> StepChangedEvent
        {
            set { StepChanged = value; }
            get { return StepChanged; }
        }

        /// <summary>Used for adding a new operation step</summary>
        /// <param name="index">Array index</param>
        /// <param name="step">Object holding status information</param>
        protected override void InsertItem(int index, OperationStep step)
        {
            // Every added step has its Operation overwritten here, so any text set before Add is
            // lost.
            step.Operation = "Entity created";
            base.InsertItem(index, step);

            // Listeners are notified after the item is in the collection, so a handler can already
            // find it by entity name.
            if (StepChanged != null)
                StepChanged(this, new OperStepChangedEventArgs(step));
        }

        /// <summary>Indicates whether an operation step for a given entity/feature class exists</summary>
        public bool Contains(string entity)
        {
            foreach (OperationStep step in this)
            {
                // Names are compared with a culture-sensitive CompareTo, and the comparison is
                // case-sensitive.
                if (step.Entity.CompareTo(entity) == 0)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>Used for assigning the number features which have been processsed for a given entity/feature class</summary>
        /// <param name="entity">Entity or feature class name</param>
        /// <param name="count">Number of records that have been processed</param>
        public void SetCount(string entity, int count)
        {
            // Every step with a matching name is updated, and each match raises its own
            // StepChanged event.
            foreach (OperationStep step in this)
            {
                if (step.Entity.CompareTo(entity) == 0)
                {
                    step.Count = count;
                    step.Operation = "Data imported";
                    if (StepChanged != null)
                        StepChanged(this, new OperStepChangedEventArgs(step));
                }
            }
        }
        /// <summary>Changes step count.</summary>
        /// <param name="entity">Entity or feature class name</param>
        /// <param name="count">Number of records that have been processed</param>
        public void Inrement(string entity, int count)
        {
            // Unlike SetCount, this method leaves Operation unchanged and raises no event.
            foreach (OperationStep step in this)
            {
                if (step.Entity.CompareTo(entity) == 0)
                {
                    step.Count = count;
                }
            }
        }
    }

    /// <summary>Used for announcing operational status changes</summary>
    public class OperStepChangedEventArgs : EventArgs
    {
        /// <summary>Current operational step</summary>
        public readonly OperationStep currentStep;

        /// <summary>Initializes the arguments</summary>
        /// <param name="step">The operation step containing the operation and feature class being processed</param>
        public OperStepChangedEventArgs(OperationStep step)
        {
            currentStep = step;
        }
    }
}
