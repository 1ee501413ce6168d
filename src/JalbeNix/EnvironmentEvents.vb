Namespace JalbeNix
Public Module EnvironmentEvents
    ''' <summary>
    ''' The host's event sources, set by _Startup.Startup and cleared by ShutdownHelper; like DTE,
    ''' each is Nothing until set in the current context.
    ''' </summary>
    <ContextStatic()> Public DTEEvents As EnvDTE.DTEEvents
    <ContextStatic()> Public DocumentEvents As EnvDTE.DocumentEvents
    <ContextStatic()> Public WindowEvents As EnvDTE.WindowEvents
    <ContextStatic()> Public TaskListEvents As EnvDTE.TaskListEvents
    <ContextStatic()> Public FindEvents As EnvDTE.FindEvents
    <ContextStatic()> Public OutputWindowEvents As EnvDTE.OutputWindowEvents
    <ContextStatic()> Public SelectionEvents As EnvDTE.SelectionEvents
    <ContextStatic()> Public BuildEvents As EnvDTE.BuildEvents
    <ContextStatic()> Public SolutionEvents As EnvDTE.SolutionEvents
    <ContextStatic()> Public SolutionItemsEvents As EnvDTE.ProjectItemsEvents
    <ContextStatic()> Public MiscFilesEvents As EnvDTE.ProjectItemsEvents
    <ContextStatic()> Public DebuggerEvents As EnvDTE.DebuggerEvents
End Module
End Namespace
