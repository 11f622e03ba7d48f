/*
 * Carries the number before and after a change for NumericTextBox's ValueChanged event; both
 * values stay settable after construction.
 */
using System;

namespace GalvaRa.CustomControls
{
    public class ValueChangedEventArgs : EventArgs
    {
        private Double _PreviousValue;
        public Double PreviousValue
        {
            get
            {
                return _PreviousValue;
            }
            set
            {
                _PreviousValue = value;
            }
        }

        private Double _NewValue;
        public Double NewValue
        {
            get
            {
                return _NewValue;
            }
            set
            {
                _NewValue = value;
            }
        }

        /// <summary>
        /// The parameters share the properties' names, so this. is needed to assign through the
        /// setters.
        /// </summary>
        public ValueChangedEventArgs(Double PreviousValue, Double NewValue)
        {
            this.PreviousValue = PreviousValue;
            this.NewValue = NewValue;
        }
    }
}
