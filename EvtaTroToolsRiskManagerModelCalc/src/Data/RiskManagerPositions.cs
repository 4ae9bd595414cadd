using System;
using System.Collections.Generic;

namespace EvtaTro.Tools.RiskManager.Model.Data.Positions
{
    /// <summary>
    /// The rows of the Actual and Simulated grids with their totals. Actual and Simulated hold the
    /// rows shown now (a filterer replaces them); AllSimulated keeps a copy of every simulated row
    /// by order number. Changed is raised after each change, or once on ResumeUpdates when changes
    /// were made while updates were suspended.
    /// </summary>
    public class RiskManagerPositions
    {
        private static readonly Position[] NoPositions = new Position[0];

        private Position[] m_Actual = NoPositions;
        private Position[] m_Simulated = NoPositions;
        private Position m_ActualTotal = new Position();
        private Position m_SimulatedTotal = new Position();
        private readonly Dictionary<long, Position> m_AllSimulated = new Dictionary<long, Position>();
        private int m_SuspendCount;
        private bool m_ChangedWhileSuspended;

        public event EventHandler Changed;

        public Position[] Actual
        {
            get { return m_Actual; }
            set { m_Actual = value ?? NoPositions; OnChanged(); }
        }

        public Position[] Simulated
        {
            get { return m_Simulated; }
            set { m_Simulated = value ?? NoPositions; OnChanged(); }
        }

        public Position ActualTotal
        {
            get { return m_ActualTotal; }
        }

        public Position SimulatedTotal
        {
            get { return m_SimulatedTotal; }
        }

        public IDictionary<long, Position> AllSimulated
        {
            get { return m_AllSimulated; }
        }

        public void ClearActual()
        {
            Actual = NoPositions;
        }

        public void ClearSimulated()
        {
            Simulated = NoPositions;
        }

        public void ResetActualTotal(Position total)
        {
            m_ActualTotal = total;
            OnChanged();
        }

        public void ResetSimulatedTotal(Position total)
        {
            m_SimulatedTotal = total;
            OnChanged();
        }

        public void SuspendUpdates()
        {
            m_SuspendCount++;
        }

        public void ResumeUpdates()
        {
            if (m_SuspendCount > 0 && --m_SuspendCount == 0 && m_ChangedWhileSuspended)
            {
                m_ChangedWhileSuspended = false;
                OnChanged();
            }
        }

        private void OnChanged()
        {
            if (m_SuspendCount > 0)
            {
                m_ChangedWhileSuspended = true;
            }
            else if (Changed != null)
            {
                Changed(this, EventArgs.Empty);
            }
        }
    }
}
