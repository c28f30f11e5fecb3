#!/usr/bin/env bash
# What the text filter's installer would do: registers the stand-in filter library for .txt in a
# file-based Mono registry. Usage: register.sh REGISTRY_DIR FILTER_LIBRARY
# Mono reads it when MONO_REGISTRY_PATH=REGISTRY_DIR.
set -e
handler='{0B5F1F5E-7A2C-4C1B-9D0E-5E1D2C3B4A01}'
filter='{0B5F1F5E-7A2C-4C1B-9D0E-5E1D2C3B4A02}'
classes="$1/LocalMachine/software/classes"
value() {
  mkdir -p "$1"
  printf '<values><value name="" type="string">%s</value></values>\n' "$2" > "$1/values.xml"
}
value "$classes/.txt/persistenthandler" "$handler"
value "$classes/clsid/${handler,,}/persistentaddinsregistered/{89bcb740-6119-101a-bcb7-00dd010655af}" "$filter"
value "$classes/clsid/${filter,,}/inprocserver32" "$(realpath "$2")"
