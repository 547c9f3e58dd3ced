// Stand-in of the CAD host's API: names the controller that paints a custom entity type.
using System;

namespace Topomatic.Dwg.Design
{
    [AttributeUsage(AttributeTargets.Class, Inherited = true)]
    public sealed class EntityControllerAttribute : Attribute
    {
        public EntityControllerAttribute(Type controllerType)
        {
            ControllerType = controllerType;
        }

        public Type ControllerType { get; }
    }
}
