namespace Ixtelix.Data.Encryption
{
    /// <summary>
    /// The type an encrypted column decrypts to, as held in its schema property
    /// "DecryptionDataType" (e.g. msprop:DecryptionDataType="2" for Integer). 0 is no type.
    /// </summary>
    public enum DBType
    {
        String = 1,
        Integer = 2,
        Double = 3,
        DateTime = 4,
        Date = 5,
        Image = 6
    }
}
