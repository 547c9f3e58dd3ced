// Stand-in of the CAD host's API: road alignment (plan curve + red profile), its corridor cross-section template and design context.
using System;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Alg.Road.Core;
using Topomatic.Cad.Foundation;

namespace Topomatic.Alg
{
    /// <summary>An alignment: the plan curve (stations and right-positive offsets) and its profiles.</summary>
    public class Alignment
    {
        public Alignment() : this(new CompoundLine()) { }

        public Alignment(CompoundLine planCurve)
        {
            Plan = new AlignmentPlan(planCurve);
            Transitions = new List<Transition>();
        }

        public string Name { get; set; }
        public AlignmentPlan Plan { get; }
        /// <summary>The alignment's profiles; each transition's red profile gives design elevations.</summary>
        public List<Transition> Transitions { get; }
        /// <summary>The road corridor, when a cross-section template is set; null otherwise.</summary>
        public Corridor Corridor { get; set; }

        /// <summary>Elevation of the first red profile that covers the station.</summary>
        public bool GetElevation(double station, out double elevation)
        {
            foreach (var t in Transitions)
                if (t.RedProfile != null && t.RedProfile.GetY(station, out elevation)) return true;
            elevation = 0;
            return false;
        }
    }

    public class AlignmentPlan
    {
        public AlignmentPlan(CompoundLine compoundLine) { CompoundLine = compoundLine ?? new CompoundLine(); }

        public CompoundLine CompoundLine { get; set; }
    }

    /// <summary>One profile stage of an alignment.</summary>
    public class Transition
    {
        public Transition() { }
        public Transition(ProjectProfile redProfile) { RedProfile = redProfile; }

        public string Name { get; set; }
        /// <summary>The design (red) profile.</summary>
        public ProjectProfile RedProfile { get; set; }
    }

    /// <summary>A profile of (station, elevation) points, linear between them.</summary>
    public class ProjectProfile
    {
        private readonly List<KeyValuePair<double, double>> _points = new List<KeyValuePair<double, double>>();

        public ProjectProfile() { }

        public ProjectProfile(IEnumerable<KeyValuePair<double, double>> points)
        {
            foreach (var p in points) Add(p.Key, p.Value);
        }

        public int Count => _points.Count;

        /// <summary>Adds a point; points are kept in station order.</summary>
        public void Add(double station, double elevation)
        {
            int i = _points.FindIndex(p => p.Key > station);
            var item = new KeyValuePair<double, double>(station, elevation);
            if (i < 0) _points.Add(item); else _points.Insert(i, item);
        }

        /// <summary>Stations of the profile's points (its breaks); with includeEnds false the first and last are left out.</summary>
        public IEnumerable<double> GetStations(bool includeEnds)
        {
            if (includeEnds) return _points.Select(p => p.Key).ToList();
            return _points.Skip(1).Take(Math.Max(0, _points.Count - 2)).Select(p => p.Key).ToList();
        }

        /// <summary>Elevation at the station by linear interpolation; false outside the profile.</summary>
        public bool GetY(double station, out double y)
        {
            y = 0;
            if (_points.Count == 0 || double.IsNaN(station)) return false;
            const double tol = 1e-9;
            if (station < _points[0].Key - tol || station > _points[_points.Count - 1].Key + tol) return false;
            if (_points.Count == 1) { y = _points[0].Value; return true; }
            for (int i = 1; i < _points.Count; i++)
            {
                var a = _points[i - 1];
                var b = _points[i];
                if (station <= b.Key + tol || i == _points.Count - 1)
                {
                    double len = b.Key - a.Key;
                    double t = len <= 0 ? 0 : Math.Max(0, Math.Min(1, (station - a.Key) / len));
                    y = a.Value + (b.Value - a.Value) * t;
                    return true;
                }
            }
            return false;
        }
    }

    /// <summary>A node of a road cross-section: X = offset (right positive), Y = elevation, Code = the link code.</summary>
    public class RedLineNode
    {
        public RedLineNode(double x, double y, int code)
        {
            X = x;
            Y = y;
            Code = code;
        }

        public double X { get; }
        public double Y { get; }
        public int Code { get; }
    }

    /// <summary>The design cross-section line from left to right.</summary>
    public class RedLineContour : IEnumerable<RedLineNode>
    {
        private readonly List<RedLineNode> _nodes;

        internal RedLineContour(List<RedLineNode> nodes) { _nodes = nodes; }

        public int Count => _nodes.Count;
        public RedLineNode this[int index] => _nodes[index];

        public IEnumerator<RedLineNode> GetEnumerator() => _nodes.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class LinkPoint
    {
        public LinkPoint(double x, double y) { X = x; Y = y; }

        public double X { get; }
        public double Y { get; }
    }

    /// <summary>An item of a corridor template: offset from the axis, height above the red profile, link code.</summary>
    public struct TemplateNode
    {
        public TemplateNode(double offset, double height, int code)
        {
            Offset = offset;
            Height = height;
            Code = code;
        }

        public double Offset { get; }
        public double Height { get; }
        public int Code { get; }
    }

    /// <summary>The road corridor: one cross-section template placed on the alignment's red profile.</summary>
    public class Corridor
    {
        public Corridor(Alignment alignment, IEnumerable<TemplateNode> template)
        {
            Alignment = alignment ?? throw new ArgumentNullException(nameof(alignment));
            Template = template.OrderBy(n => n.Offset).ToList();
        }

        public Alignment Alignment { get; }
        public IList<TemplateNode> Template { get; }

        /// <summary>The cross-section at the station; null when the station lies off the plan or the profile.</summary>
        public DesignContext CreateDesignContext(double station, BuildMode mode)
        {
            var line = Alignment.Plan.CompoundLine;
            if (!line.StaOffsetToPos(station, 0.0, out _)) return null;
            if (!Alignment.GetElevation(station, out var z)) return null;
            var nodes = Template.Select(n => new RedLineNode(n.Offset, z + n.Height, n.Code)).ToList();
            return new DesignContext(station, mode, nodes);
        }
    }

    public class DesignContext
    {
        private readonly List<RedLineNode> _nodes;

        internal DesignContext(double station, BuildMode mode, List<RedLineNode> nodes)
        {
            Station = station;
            Mode = mode;
            _nodes = nodes;
        }

        public double Station { get; }
        public BuildMode Mode { get; }

        public RedLineContour GetRedLineContour() => new RedLineContour(new List<RedLineNode>(_nodes));

        /// <summary>The first node with the code, or null.</summary>
        public LinkPoint LinkByCode(int code)
        {
            var n = _nodes.FirstOrDefault(x => x.Code == code);
            return n == null ? null : new LinkPoint(n.X, n.Y);
        }
    }

    /// <summary>Target of an alias only.</summary>
    public class Vector3 { }

    /// <summary>Target of an alias only.</summary>
    public class Position3 { }

    /// <summary>Target of an alias only.</summary>
    public class Polyline3 { }

    /// <summary>The arrangement (bridge project) model of a drawing.</summary>
    public class Arrangement : Topomatic.Arrangements.ArrangementModel
    {
        public Arrangement() { }
        public Arrangement(Topomatic.Dwg.Drawing drawing, Topomatic.Arrangements.ModelFinder finder) : base(drawing, finder) { }
    }
}

namespace Topomatic.Alg.Road.Core
{
    /// <summary>What a corridor context is built for (flags; 3 = plan and profile).</summary>
    [Flags]
    public enum BuildMode
    {
        None = 0,
        Plan = 1,
        Profile = 2,
        Surfaces = 4,
    }

    /// <summary>A road model (.roadx): its alignment and design surface.</summary>
    public class RoadModel
    {
        public RoadModel() { }

        public RoadModel(Topomatic.Alg.Alignment alignment, Topomatic.Sfc.Surface surface)
        {
            Alignment = alignment;
            Surface = surface;
        }

        public string Name { get; set; }
        public Topomatic.Alg.Alignment Alignment { get; set; }
        public Topomatic.Sfc.Surface Surface { get; set; }
    }
}

namespace Topomatic.Alg.Runtime
{
    /// <summary>The running host's engine: the current working drawing.</summary>
    public class ApplicationEngine
    {
        private static ApplicationEngine _current = new ApplicationEngine();

        public static ApplicationEngine Current
        {
            get => _current;
            set => _current = value ?? new ApplicationEngine();
        }

        /// <summary>The working model drawing (set by the host when a project opens).</summary>
        public Topomatic.Dwg.DwgModelSpace Drawing { get; set; }
    }
}
