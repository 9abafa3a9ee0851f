/*
 * Storable project that acts as a library of ProjectCode entries, arranged by ProjectPath on
 * IProjectShelf shelves. It has a settable Id, an identity, settings and the server it belongs to.
 * Code entries can be added, relinked, removed, found, promoted and demoted, and library, resource
 * and storage changes are signalled by events. Package builds and package servers drive Package,
 * Preview and Publish, each reporting through a progress sink.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Threading.Tasks;
using Microsoft.CodeAnalysis;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Text.Json;

namespace Rhino.Runtime.Code.Projects;

public delegate void ProjectEventHandler<TEventArgs>(IProject project, TEventArgs args) where TEventArgs : EventArgs;

[DataSerializer(typeof(ProjectSerializer))]
public interface IProject :
    ILibrary<IProjectShelf, ProjectPath, ProjectCode>,
    IStorable
{
    Guid Id { get; set; }

    ProjectIdentity Identity { get; }

    ProjectSettings Settings { get; }

    IEnumerable<LanguageSpec> QueryLanguageSpecs();

    IProjectServer Server { get; }

    event ProjectEventHandler<ProjectLibrariesSetEventArgs>? LibrariesSet;

    event ProjectEventHandler<ProjectResourcesSetEventArgs>? ResourcesSet;

    event ProjectEventHandler<StorageSetEventArgs>? StorageSet;

    ProjectCode Add(ICode code);

    ProjectCode Add(ProjectPath path, ICode code);

    /// <summary>
    /// Relink takes a code's id and a uri and returns the resulting ProjectCode.
    /// </summary>
    ProjectCode Relink(Guid id, Uri uri);

    ProjectCode Remove(Guid id);

    /// <summary>
    /// Find results are nullable, so a missing code yields null, while Add, Relink and Remove
    /// return non-nullable entries.
    /// </summary>
    ProjectCode? Find(ICode code);

    ProjectCode? Find(Guid id);

    void Promote(Guid id);

    void Demote(Guid id);

    ProjectLibraries Libraries { get; }

    ProjectResources Resources { get; }

    IEnumerable<ProjectPackageBuild> PackageBuilds { get; }

    IEnumerable<ProjectPackageServer> PackageServers { get; }

    void Package(Host host, ProjectPackageBuild build, IProgress<ProgressReport> progress);

    void Preview(Host host, ProjectPackageBuild build, IProgress<ProgressReport> progress);

    /// <summary>
    /// Publish returns a Task and targets a package server, whereas Package and Preview return
    /// void.
    /// </summary>
    Task Publish(Host host, ProjectPackageBuild build, ProjectPackageServer server, IProgress<ProgressReport> progress);
}
