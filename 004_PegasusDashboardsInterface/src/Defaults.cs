/*
 * Serializable tree of defaults for the dashboard header: Defaults holds DashboardDefaults, which
 * holds a Header with a title image and title text. Each level creates its children on
 * construction, so a fresh Defaults serializes with a complete header. That header has an empty
 * image resource id, a size of 0 by 0, Default modes and a fixed title text.
 */
using System.Xml.Serialization;
using System;

namespace Pegasus.DashboardsInterface
{
    [Serializable]
    public class Defaults
    {
        // DashboardDefaults
        public DashboardDefaults DashboardDefaults = new DashboardDefaults();
    }

    [Serializable]
    public class DashboardDefaults // Dashboards->Default->Header
    {
        // Header
        public Header Header = new Header();
    }

    [Serializable]
    public class Header // Dashboards->Default->Header
    {
        // TitleImage
        public TitleImage TitleImage = new TitleImage();

        // TitleText
        public TitleText TitleText = new TitleText();
    }

    [Serializable]
    public class TitleImage // Dashboards->Default->Header->TitleImage
    {
        public string ImgResourceId = "";
        public Size Size = new Size();
        public string Mode = "Default";
    }

    [Serializable]
    public class TitleText // Dashboards->Default->Header->TitleText
    {
        public string Text = "Pegasus Dashboards";
        public string Mode = "Default";
    }

    [Serializable]
    public class Size // Dashboards->Default->Header->TitleImage->Size
    {
        public int Width;
        public int Height;
    }
}
