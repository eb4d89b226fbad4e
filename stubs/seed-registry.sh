#!/bin/sh
# Stand-in for the registry of a Windows 10 x64 PC with .NET 3.5, .NET 4.8 and PowerShell: seeds
# Mono's file registry (HKLM under $MONO_REGISTRY_PATH, else /etc/mono/registry), adding only the
# keys and values that are missing. The main program's own keys are not seeded.
root=${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine

seed() { # key, value name, value type, value
    dir=$root/$(printf '%s' "$1" | tr '\\A-Z' '/a-z')
    mkdir -p "$dir" || exit 1
    [ -n "$2" ] || return 0
    line="<value name=\"$2\"
type=\"$3\">$4</value>"
    if [ ! -f "$dir/values.xml" ]; then
        printf '<values>\n%s\n</values>\n' "$line" > "$dir/values.xml"
    elif ! grep -q "^<value name=\"$2\"$" "$dir/values.xml"; then
        printf '%s\n</values>\n' "$line" > "$dir/values.new"
        grep -v '^</values>$' "$dir/values.xml" | cat - "$dir/values.new" > "$dir/values.xml.tmp"
        mv "$dir/values.xml.tmp" "$dir/values.xml" && rm "$dir/values.new"
    fi
}

seed 'SOFTWARE\Wow6432Node\Microsoft\Windows NT\CurrentVersion' CurrentMajorVersionNumber int 10
seed 'SOFTWARE\Microsoft\NET Framework Setup\NDP\v3.5' Install int 1
seed 'SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full' Release int 528040
seed 'SOFTWARE\Microsoft\PowerShell\1' Install int 1
seed 'SOFTWARE\Microsoft\Updates'
