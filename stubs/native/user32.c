/*
 * Stand-in for user32.dll under Mono: the two calls BririLin makes, answered by the Mono Windows
 * Forms runtime that loaded this library, in the application domain of the calling thread.
 *   SendMessage(hWnd, EM_LINEFROMCHAR, -1 or a character index, 0): the zero-based line of that
 *     character (the caret's for -1) in the text box hWnd, counted from its text; other messages
 *     answer 0.
 *   PostMessage: queues the message for a window of this process; 0 when there is none.
 */
#include <stdint.h>
#include <mono/jit/jit.h>
#include <mono/metadata/assembly.h>
#include <mono/metadata/class.h>
#include <mono/metadata/object.h>

#define EM_LINEFROMCHAR 0xC9

static MonoClass *forms_class(const char *name)
{
    MonoImage *image = mono_image_loaded("System.Windows.Forms");
    return image ? mono_class_from_name(image, "System.Windows.Forms", name) : NULL;
}

static MonoObject *call(MonoClass *klass, const char *name, int argc, MonoObject *self, void **args)
{
    MonoObject *exc = NULL, *ret;
    MonoMethod *method = klass ? mono_class_get_method_from_name(klass, name, argc) : NULL;

    if (!method)
        return NULL;
    if (self)
        method = mono_object_get_virtual_method(self, method);
    ret = mono_runtime_invoke(method, self, args, &exc);
    return exc ? NULL : ret;
}

int SendMessage(int hWnd, int wMsg, int wParam, int lParam)
{
    intptr_t handle = (uint32_t)hWnd;
    void *args[1] = { &handle };
    MonoObject *box, *ret;
    MonoString *text;
    mono_unichar2 *chars;
    int index = wParam, line = 0, i;

    (void)lParam;
    if (wMsg != EM_LINEFROMCHAR)
        return 0;
    box = call(forms_class("Control"), "FromHandle", 1, NULL, args);
    if (!box || !mono_object_isinst(box, forms_class("TextBoxBase")))
        return 0;
    if (index == -1) {
        ret = call(forms_class("TextBoxBase"), "get_SelectionStart", 0, box, NULL);
        if (!ret)
            return 0;
        index = *(int *)mono_object_unbox(ret);
    }
    text = (MonoString *)call(forms_class("Control"), "get_Text", 0, box, NULL);
    if (!text)
        return 0;
    chars = mono_string_chars(text);
    for (i = 0; i < index && i < mono_string_length(text); i++)
        if (chars[i] == '\n')
            line++;
    return line;
}

int PostMessage(int hWnd, int wMsg, int wParam, int lParam)
{
    intptr_t handle = (uint32_t)hWnd, w = wParam, l = lParam;
    void *args[4] = { &handle, &wMsg, &w, &l };
    MonoObject *ret;

    if (!call(forms_class("Control"), "FromHandle", 1, NULL, args))
        return 0;
    ret = call(forms_class("XplatUI"), "PostMessage", 4, NULL, args);
    return ret && *(MonoBoolean *)mono_object_unbox(ret);
}
