/*
 * Supplies a description attribute that reads its text from a resource table each time it is
 * asked, and a holder for a set of licence module flags. LocalizedDescriptionAttribute stores a
 * resource key and a ResourceManager built from a resource type, then looks the key up in
 * Description. ModulesWelvitia keeps the flags in Value, starting from Basic, and Add, Remove and
 * most availability checks work on that one value with bitwise operations.
 */
using System;
using System.Text;
using System.ComponentModel;

namespace Welvitia.Core
{
    /// <summary>
    /// Muestra una descripción localizada en el atributo DescriptionAttribute
    /// </summary>
    public class LocalizedDescriptionAttribute: DescriptionAttribute
    {
        readonly string _resourceKey;
        readonly System.Resources.ResourceManager _resource;

        /// <param name="resourceKey">Clave de la propiedad para buscar dentro del ResourceManager</param>
        /// <param name="resourceType">Tipo del Resources a utilizar ManagerResource</param>
        public LocalizedDescriptionAttribute(string resourceKey, Type resourceType)
        {
            // One manager is created per attribute instance, and each lookup uses the current UI
            // culture at the moment Description is read.
            _resource = new System.Resources.ResourceManager(resourceType);
            _resourceKey = resourceKey;
        }

        public override string Description
        {
            get
            {
                string description = _resource.GetString(_resourceKey);
                // A missing or empty resource string shows as the key wrapped in double brackets,
                // for example "[[Status_Open]]", so untranslated entries stay visible instead of
                // blank.
                return string.IsNullOrEmpty(description) ? string.Format("[[{0}]]", _resourceKey) : description;
            }
        }
    }

    /// <summary>
    /// Marks Value as the default property for designers and property grids.
    /// </summary>
    [DefaultPropertyAttribute("Value")]
    public class ModulesWelvitia
    {
        public LicencyModules Value { get; set; }

        public ModulesWelvitia()
        {
            Value = LicencyModules.Basic;
        }

        public void Add(LicencyModules addModule)
        {
            // Bitwise OR sets the module's bits; adding a module that is already present changes
            // nothing.
            Value |= addModule;
        }

        public void Remove(LicencyModules removeModule)
        {
            // ANDing with the complement clears only those bits; removing an absent module changes
            // nothing.
            Value &= ~removeModule;
        }

        /// <summary>
        /// Comprueba si el módulo está activado
        /// </summary>
        /// <param name="checkModule">Módulo a comprobar</param>
        /// <returns>Verdadero si el módulo está activado</returns>
        public bool CheckModuleAvailable(LicencyModules checkModule)
        {        
            // HasFlag needs every bit of checkModule to be set, so a combined value passes only if
            // all its modules are active.
            return Value.HasFlag(checkModule);
        }

        /// <summary>
        /// These two report true whatever Value holds.
        /// </summary>
        public bool BasicModuleAvailable { get { return true; } }
        public bool APIModuleAvailable { get { return true; } }
        public bool FilesModuleAvailable { get { return Value.HasFlag(LicencyModules.Files); } }
        public bool DevelopingModuleAvailable { get { return Value.HasFlag(LicencyModules.Developing); } }
        public bool DesignModuleAvailable { get { return Value.HasFlag(LicencyModules.Design); } }
        public bool StoresModuleAvailable { get { return Value.HasFlag(LicencyModules.Stores); } }
        public bool ServicesModuleAvailable { get { return Value.HasFlag(LicencyModules.Services); } }
        public bool ManufacturingModuleAvailable { get { return Value.HasFlag(LicencyModules.Manufacturing); } }
        public bool TPVModuleAvailable { get { return Value.HasFlag(LicencyModules.TPV); } }
        public bool FinanceModuleAvailable { get { return Value.HasFlag(LicencyModules.Finance); } }
        public bool CDPModuleAvailable { get { return Value.HasFlag(LicencyModules.CDP); } }
        public bool MRPModuleAvailable { get { return Value.HasFlag(LicencyModules.MRP); } }
    }
}
