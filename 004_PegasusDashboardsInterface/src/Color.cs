/*
 * Serializable colour that holds its hex text.
 */
using System;

namespace Pegasus.DashboardsInterface
{
    [Serializable]
    public class Color
    {
        public string Hex;
    }
}
