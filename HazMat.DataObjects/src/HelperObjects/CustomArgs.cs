/*
 * Event argument that carries a single text result to event handlers.
 */
using System;

namespace HazMat.DataObjects.HelperObjects
{
    public class CustomArgs : EventArgs
    {
        public string result { get; set; }

    }
}
