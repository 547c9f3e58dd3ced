// Stand-in of the CAD host's project file: the runner's own small JSON (alignments with plan and profile, surfaces as 3D points, drawings, the bridges model).
using System.Collections.Generic;
using Newtonsoft.Json;

namespace HostRunner
{
    internal sealed class ProjectFile
    {
        [JsonProperty("name")] public string Name { get; set; }
        [JsonProperty("description")] public string Description { get; set; }
        [JsonProperty("alignments")] public List<AlignmentData> Alignments { get; set; } = new List<AlignmentData>();
        [JsonProperty("surfaces")] public List<SurfaceData> Surfaces { get; set; } = new List<SurfaceData>();
        [JsonProperty("drawings")] public List<DrawingData> Drawings { get; set; } = new List<DrawingData>();
        [JsonProperty("bridges")] public BridgesData Bridges { get; set; }
    }

    internal sealed class AlignmentData
    {
        [JsonProperty("name")] public string Name { get; set; }
        /// <summary>Plan vertices [x, y] (optionally [x, y, bulge]).</summary>
        [JsonProperty("plan")] public List<double[]> Plan { get; set; } = new List<double[]>();
        /// <summary>Profile vertices [station, elevation].</summary>
        [JsonProperty("profile")] public List<double[]> Profile { get; set; } = new List<double[]>();
        /// <summary>Cross-section template nodes [offset (right positive), height above the profile, link code]; none means no corridor.</summary>
        [JsonProperty("template")] public List<double[]> Template { get; set; } = new List<double[]>();
    }

    internal sealed class SurfaceData
    {
        [JsonProperty("name")] public string Name { get; set; }
        /// <summary>"ground" or "project".</summary>
        [JsonProperty("role")] public string Role { get; set; }
        /// <summary>Points [x, y, z].</summary>
        [JsonProperty("points")] public List<double[]> Points { get; set; } = new List<double[]>();
    }

    internal sealed class DrawingData
    {
        [JsonProperty("name")] public string Name { get; set; }
        [JsonProperty("lines")] public List<double[]> Lines { get; set; } = new List<double[]>();
        /// <summary>Polylines [[x, y], ...]; one whose last point repeats its first is closed.</summary>
        [JsonProperty("polylines")] public List<List<double[]>> Polylines { get; set; } = new List<List<double[]>>();
    }

    /// <summary>The bridges model: a folder of the project with its drawing, placed on an alignment between two surfaces.</summary>
    internal sealed class BridgesData
    {
        [JsonProperty("name")] public string Name { get; set; }
        [JsonProperty("alignment")] public string Alignment { get; set; }
        [JsonProperty("ground")] public string Ground { get; set; }
        [JsonProperty("project")] public string Project { get; set; }
    }
}
