using System.Collections.Generic;
using System;

namespace dramevel.nw.nwbc.browser.chromium.util
{
    /// <summary>
    /// Keeps the zoom step of one browser and maps it to a percentage; step 0 is 100 percent.
    /// </summary>
    internal class ZoomHandler
    {
        private readonly Dictionary<int, int> _stepsToScale;

        private int _currentStep;

        /// <summary>
        /// Possible zoom steps: -7, -6, -5, -4, -3, -2, -1, 0, 1, 2, 3, 4, 5, 6, 7, 8
        /// The amount defines from which step the user can not go out or in.
        /// </summary>
        private int _minSteps = -7;
        private int _maxSteps = 8;

        public ZoomHandler()
        {
            // Step 9 (500) is never reached by stepping since _maxSteps is 8; the table's entries
            // must stay in ascending step order because UpdateCurrentStep walks Values by
            // position.
            _stepsToScale = new Dictionary<int, int>()
            {
                { -7, 25},
                { -6, 33},
                { -5, 50},
                { -4, 67},
                { -3, 75},
                { -2, 80},
                { -1, 90},
                { 0, 100},
                { 1, 110},
                { 2, 125},
                { 3, 150},
                { 4, 175},
                { 5, 200},
                { 6, 250},
                { 7, 300},
                { 8, 400},
                { 9, 500}
            };
        }

        /// <summary>
        /// Get next zoomlevel according to the direction. 
        /// </summary>
        /// <param name="direction">ZoomDirection</param>
        /// <param name="zoomScale">Is set to the zoom-value depending on the step the user is currently at. Value is between 25 and 400.</param>
        /// <returns>true when zoomScale has been updated.</returns>
        public bool GetZoomLevel(dramevel.nw.nwbc.browser.chromium.util.ZoomDirection direction, out int zoomScale)
        {
            bool zoomChanged = false;
            if (direction == dramevel.nw.nwbc.browser.chromium.util.ZoomDirection.Down && _currentStep > _minSteps)
            {
                zoomChanged = true;
                _currentStep--;
            }

            if (direction == dramevel.nw.nwbc.browser.chromium.util.ZoomDirection.Up && _currentStep < _maxSteps)
            {
                zoomChanged = true;
                _currentStep++;
            }

            if (direction == dramevel.nw.nwbc.browser.chromium.util.ZoomDirection.Reset && _currentStep != 0)
            {
                zoomChanged = true;
                _currentStep = 0;
            }
            // The step always stays within the table, so this lookup does not throw.
            zoomScale = _stepsToScale[_currentStep];

            return zoomChanged;
        }

        /// <summary>
        /// Updates the current index used to calculate the next zoom level
        /// Will be used when a keyboard or mouse-gesture triggered a zoom and this affects nwbc
        /// </summary>
        /// <param name="currentScale"></param>
        public void UpdateCurrentStep(int currentScale)
        {
            // Finds the first scale at or above the given one, e.g. 130 gives step 3 (150) and 20
            // gives -7 (25).
            int min = _minSteps;
            foreach (int currentZoomValue in _stepsToScale.Values)
            {
                if (currentZoomValue >= currentScale)
                {
                    break;
                }
                min++;
            }

            // Clamps so that scales above 400 still land on the top step, e.g. 500 gives 8, not 9.
            _currentStep = System.Math.Min(min, _maxSteps);
        }
    }
}
