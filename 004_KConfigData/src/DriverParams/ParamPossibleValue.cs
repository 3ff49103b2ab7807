/*
 * A selectable value that pairs the text shown to the user with the text sent to the device, each
 * raising its change event after every set. IsValid needs both strings to contain non-whitespace
 * text.
 */
using System;

namespace KConfigData.DriverParams
{
    public class ParamPossibleValue
    {
        private string _userValue;
        public event EventHandler UserValueChanged;
        private string _deviceValue;
        public event EventHandler DeviceValueChanged;

        #region Properties

        public string UserValue
        {
            get { return _userValue; }
            set
            {
                _userValue = value;
                if (UserValueChanged != null)
                {
                    UserValueChanged(this, new EventArgs());
                }
            }
        }

        public string DeviceValue
        {
            get { return _deviceValue; }
            set
            {
                _deviceValue = value;
                if (DeviceValueChanged != null)
                {
                    DeviceValueChanged(this, new EventArgs());
                }
            }
        }

        public bool IsValid
        {
            get { return !string.IsNullOrWhiteSpace(UserValue) && !string.IsNullOrWhiteSpace(DeviceValue); }
        }

        #endregion

        #region Public Methods

        public ParamPossibleValue Copy()
        {
            // Only the two strings are copied; subscribers to this instance's events are not
            // carried over to the copy.
            ParamPossibleValue toRet = new ParamPossibleValue();
            toRet.UserValue = this.UserValue;
            toRet.DeviceValue = this.DeviceValue;

            return toRet;
        }

        #endregion
    }
}
