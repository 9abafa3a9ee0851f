/*
 * Defines the local drive as a storage site for console use. All file handling comes from
 * FileStorageSite, and this class only turns off opening and revealing: CanOpen reports false, and
 * Open and Reveal always throw NotSupportedException.
 */
using System;
using Rhino.Runtime.Code.Languages;

namespace Rhino.Runtime.Code.Storage.Local
{
  public sealed class ConsoleFileStorageSite : FileStorageSite
  {
    public override StorageSiteIdentity Id { get; } = new StorageSiteIdentity("Local Drive", "teltera.console.file");

    public ConsoleFileStorageSite() { }

    #region IStorageSite
    public override bool CanOpen<TParent>() => false;
    public override IStorageSiteContext Open<TControl>(TControl parent, StorageSiteTheme theme) => throw new NotSupportedException("This method is not supported.");
    public override void Reveal<TParent>(Uri uri) => throw new NotSupportedException("This method is not supported.");
    #endregion
  }
}
