namespace Welvitia.Core
{
    /// <summary>
    /// Tipos de pregunta de un cuestionario de calidad. The value is the number stored in the
    /// Tipo column; any other number is free text.
    /// </summary>
    public enum QualityQuestionnaireItemType
    {
        Number = 1,
        List = 2,
        Boolean = 3
    }

    /// <summary>
    /// Tipo de escalonamiento entre una fase de fabricación y la siguiente.
    /// </summary>
    public enum ManufacturingStaggeringType
    {
        None,
        Minutes,
        Piece,
        Percent
    }

    /// <summary>
    /// Clase de activo de un parte de trabajo; each one is stored in its own column
    /// (Matricula, NumTelefono or CodArticulo).
    /// </summary>
    public enum WorkOrderAssetType
    {
        Product,
        Vehicle,
        Phone
    }

    /// <summary>
    /// Resultado de una evaluación de un parte de trabajo (codes "C" and "I" in ServicesInternal).
    /// </summary>
    public enum WorkOrderEvaluationStatus
    {
        Undefined,
        Yes,
        No
    }

    /// <summary>
    /// Permisos de una tabla. The value is the position of the permission's flag in the
    /// permissions string (TableSecurity), so values must run from 0 without gaps.
    /// </summary>
    public enum TablePermissions
    {
        Read = 0,
        [LocalizedDescription("Tables_Permissions_Add", typeof(Welvitia.Core.Properties.Resources))]
        Add = 1,
        [LocalizedDescription("Tables_Permissions_Modify", typeof(Welvitia.Core.Properties.Resources))]
        Modify = 2,
        [LocalizedDescription("Tables_Permissions_Delete", typeof(Welvitia.Core.Properties.Resources))]
        Delete = 3,
        [LocalizedDescription("Tables_Permissions_FilesOpen", typeof(Welvitia.Core.Properties.Resources))]
        FilesOpen = 4,
        [LocalizedDescription("Tables_Permissions_FilesImport", typeof(Welvitia.Core.Properties.Resources))]
        FilesImport = 5,
        [LocalizedDescription("Tables_Permissions_FilesDelete", typeof(Welvitia.Core.Properties.Resources))]
        FilesDelete = 6
    }
}
