/* Stand-in for Windows COM activation (ole32.dll's CoCreateInstance), which Mono's
 * Activator.CreateInstance(Type.GetTypeFromCLSID(...)) calls. Only Outlook.Application's class
 * id is registered: it is answered by the Outlook stand-in (Stubs.Email.OutlookServer.Create in
 * Outlook.cs), called through the Mono runtime this library is loaded into. Built as
 * libole32.so next to the program; put its folder on LD_LIBRARY_PATH. */
#include <stddef.h>
#include <string.h>

typedef struct { unsigned int d1; unsigned short d2, d3; unsigned char d4[8]; } GUID;
typedef void MonoAssembly, MonoImage, MonoClass, MonoMethod, MonoObject;

extern void mono_assembly_foreach (void (*func) (void *, void *), void *user_data);
extern MonoImage *mono_assembly_get_image (MonoAssembly *a);
extern MonoClass *mono_class_from_name (MonoImage *image, const char *name_space, const char *name);
extern MonoMethod *mono_class_get_method_from_name (MonoClass *klass, const char *name, int param_count);
extern MonoObject *mono_runtime_invoke (MonoMethod *method, void *obj, void **params, MonoObject **exc);
extern void *mono_object_unbox (MonoObject *obj);

#define REGDB_E_CLASSNOTREG 0x80040154
#define E_FAIL 0x80004005

static const GUID CLSID_Outlook = { 0x0006F03A, 0, 0, { 0xC0, 0, 0, 0, 0, 0, 0, 0x46 } };

static void find_server (void *assembly, void *found)
{
	if (*(MonoClass **) found == NULL)
		*(MonoClass **) found = mono_class_from_name (mono_assembly_get_image (assembly), "Stubs.Email", "OutlookServer");
}

int CoCreateInstance (const GUID *clsid, void *outer, unsigned int context, const GUID *iid, void **ppv)
{
	MonoClass *server = NULL;
	MonoObject *exc = NULL, *ret;

	*ppv = NULL;
	if (memcmp (clsid, &CLSID_Outlook, sizeof (GUID)) != 0)
		return REGDB_E_CLASSNOTREG;
	mono_assembly_foreach (find_server, &server);
	if (server == NULL)
		return REGDB_E_CLASSNOTREG;
	ret = mono_runtime_invoke (mono_class_get_method_from_name (server, "Create", 0), NULL, NULL, &exc);
	if (exc != NULL || ret == NULL)
		return E_FAIL;
	*ppv = *(void **) mono_object_unbox (ret);
	return 0;
}
