/*
 * A numeric range with a step, used for interval-type driver parameters. Each setter stores the
 * new value and then raises its own change event, even when the value is unchanged. IsValid
 * requires only that MinVal is strictly below MaxVal; StepVal is not checked.
 */
using System;

namespace KConfigData.DriverParams
{
    public class ParamPossibleInterval
    {
        private double _minVal;
        public event EventHandler MinValueChanged;
        private double _maxVal;
        public event EventHandler MaxValueChanged;
        private double _stepVal;
        public event EventHandler StepValueChanged;

        #region Properties

        public double MinVal
        {
            get { return _minVal; }
            set
            {
                _minVal = value;
                if (MinValueChanged != null)
                {
                    MinValueChanged(this, new EventArgs());
                }
            }
        }

        public double MaxVal
        {
            get { return _maxVal; }
            set
            {
                _maxVal = value;
                if (MaxValueChanged != null)
                {
                    MaxValueChanged(this, new EventArgs());
                }
            }
        }

        public double StepVal
        {
            get { return _stepVal; }
            set
            {
                _stepVal = value;
                if (StepValueChanged != null)
                {
                    StepValueChanged(this, new EventArgs());
                }
            }
        }

        public bool IsValid
        {
            get
            {
                bool isValid = MinVal < MaxVal;
                
                return isValid;
            }
        }

        #endregion

        public ParamPossibleInterval()
        {
            // MinVal and MaxVal stay 0, so a new interval is invalid until MaxVal is set above
            // MinVal.
            StepVal = 1;
        }

        #region Public Methods

        public ParamPossibleInterval Copy()
        {
            // The copy starts with no event handlers, so setting its values notifies none of the
            // source's subscribers.
            ParamPossibleInterval toRet = new ParamPossibleInterval();
            toRet.MinVal = this.MinVal;
            toRet.MaxVal = this.MaxVal;
            toRet.StepVal = this.StepVal;

            return toRet;
        }

        #endregion
    }
}
