// Stands in for the factory host SDK's task result (CALTERIX.Factory.Core.RunStatus) and the task
// attributes the host reads (CALTERIX.Factory.Core, CALTERIX.Factory.Core.TaskAttributes).
using System;

namespace CALTERIX.Factory.Core
{
    public class RunStatus
    {
        /// <summary>Passed is the older name of Pass; tasks of both ages compare equal.</summary>
        public enum Result { Pass, Passed = Pass, Fail, Aborted, Skipped }

        public Result End_Result { get; private set; }
        public string Message { get; private set; }

        public RunStatus() : this(Result.Pass, null) { }
        public RunStatus(Result result) : this(result, null) { }
        public RunStatus(Result result, string message) { End_Result = result; Message = message; }

        public override string ToString() { return End_Result + (string.IsNullOrEmpty(Message) ? "" : ": " + Message); }
    }

    /// <summary>Marks a public static method returning RunStatus as a task of the host.</summary>
    [AttributeUsage(AttributeTargets.Method)]
    public class TaskAttribute : Attribute
    {
        public enum TaskType { Action, Validation, FactoryTask, Initialization, Instrumented, SMBus, CommandLine, Task_cleanup, PMBus, Misc }

        public TaskType Type { get; }
        public string Version { get; }
        public string Change_Note { get; }
        public string Dependencies { get; set; }

        public TaskAttribute(TaskType type) : this(type, "1.0.0", "") { }
        public TaskAttribute(TaskType type, string version) : this(type, version, "") { }
        public TaskAttribute(TaskType type, string version, string change_note) { Type = type; Version = version; Change_Note = change_note; }
    }

    /// <summary>Scripts saved with the old task name still find this task.</summary>
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public class TaskRenamedFromAttribute : Attribute
    {
        public string Old_Name { get; }
        public string Old_Namespace { get; }
        public string Old_Class { get; }
        public string Reason { get; }

        public TaskRenamedFromAttribute(string old_name, string reason) { Old_Name = old_name; Reason = reason; }
        public TaskRenamedFromAttribute(string old_name, string old_namespace, string old_class, string new_namespace, string reason)
        {
            Old_Name = old_name; Old_Namespace = old_namespace; Old_Class = old_class; Reason = reason;
        }
    }

    /// <summary>The parameter is shown only while the named static bool method of the task's class returns true.</summary>
    [AttributeUsage(AttributeTargets.Parameter)]
    public class ConditionalParameterVisibilityAttribute : Attribute
    {
        public string Method_Name { get; }
        public string Description { get; }
        public ConditionalParameterVisibilityAttribute(string method_name, string description) { Method_Name = method_name; Description = description; }
    }
}

namespace CALTERIX.Factory.Core.TaskAttributes
{
    [AttributeUsage(AttributeTargets.Parameter)]
    public class FileParameterAttribute : Attribute
    {
        public string Filter { get; }
        public string Title { get; }
        public FileParameterAttribute(string filter, string title) { Filter = filter; Title = title; }
    }

    [AttributeUsage(AttributeTargets.Parameter)]
    public class FileDirectoryAttribute : Attribute
    {
        public string Description { get; }
        public bool Show_New_Folder_Button { get; }
        public FileDirectoryAttribute(string description, bool show_new_folder_button) { Description = description; Show_New_Folder_Button = show_new_folder_button; }
    }

    /// <summary>The parameter's value is made by this editor (a TaskPropertyEditor).</summary>
    [AttributeUsage(AttributeTargets.Parameter)]
    public class CustomTaskPropertyTypeAttribute : Attribute
    {
        public Type Editor_Type { get; }
        public CustomTaskPropertyTypeAttribute(Type editor_type) { Editor_Type = editor_type; }
    }

    /// <summary>Cancelling the script stops this task at once instead of after it ends.</summary>
    [AttributeUsage(AttributeTargets.Method)]
    public class AbortTaskImmediatelyOnCancelAttribute : Attribute { }

    /// <summary>
    /// Base of the editors a task parameter names with CustomTaskPropertyType: the property grid
    /// opens it modally; it asks for the value as text and parses it, so a console host uses the same text.
    /// </summary>
    public abstract class TaskPropertyEditor : System.Drawing.Design.UITypeEditor
    {
        public abstract object Parse_Text(string text);
        public abstract string To_Text(object value);
        public abstract string Text_Form { get; }

        public override System.Drawing.Design.UITypeEditorEditStyle GetEditStyle(System.ComponentModel.ITypeDescriptorContext context)
        {
            return System.Drawing.Design.UITypeEditorEditStyle.Modal;
        }

        public override object EditValue(System.ComponentModel.ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            var answer = Plugin.Get_String("Enter " + Text_Form + " (now: " + (value == null ? "none" : To_Text(value)) + ")", context?.PropertyDescriptor?.Name ?? "Value", null);
            return answer.Cancelled ? value : Parse_Text(answer.Value);
        }
    }
}
