/*
 * Stand-in for the two system-menu functions of Windows' user32.dll that FormTranslatable calls:
 * GetSystemMenu and AppendMenu. Mono on Linux has neither. This library keeps each window's menu
 * items in memory and reports each appended item on stderr. Built as libuser32.dll.so beside
 * ZENTATORLocalizer.dll, where Mono looks for "user32.dll".
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef struct Item { int flags; intptr_t id; char *text; struct Item *next; } Item;
typedef struct Menu { void *window; Item *items; struct Menu *next; } Menu;

static Menu *menus;

/* The menu of a window, made on first use; with revert set its items are dropped and NULL comes back, as on Windows. */
void *GetSystemMenu(void *window, int revert)
{
    Menu *menu = menus;
    while (menu && menu->window != window)
        menu = menu->next;
    if (!menu) {
        menu = calloc(1, sizeof(Menu));
        menu->window = window;
        menu->next = menus;
        menus = menu;
    }
    if (revert) {
        while (menu->items) {
            Item *item = menu->items;
            menu->items = item->next;
            free(item->text);
            free(item);
        }
        return NULL;
    }
    return menu;
}

int AppendMenu(void *handle, int flags, intptr_t id, const char *text)
{
    Menu *menu = handle;
    Item **last, *item;
    if (!menu)
        return 0;
    item = calloc(1, sizeof(Item));
    item->flags = flags;
    item->id = id;
    item->text = strdup(text ? text : "");
    for (last = &menu->items; *last; last = &(*last)->next)
        ;
    *last = item;
    fprintf(stderr, "user32: window %p menu item flags=0x%x id=%ld text=\"%s\"\n", menu->window, flags, (long)id, item->text);
    return 1;
}
