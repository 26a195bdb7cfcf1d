# Not a program: sourced by the notepad and explorer stand-ins. Mono starts
# Process.Start("notepad", path) as the command line `notepad <path>` split the way a shell
# splits it, so every backslash is dropped ("/root/Desktop\Add-Ins.txt" arrives as
# "/root/DesktopAdd-Ins.txt") and each space splits the path into words. winpath WORDS...
# prints the existing path those words came from: the words joined by single spaces as they
# are, with backslashes made slashes, or else found by walking the folders from / (or from .,
# then /, since a leading backslash is dropped too) and matching each name (less its
# backslashes) against the front of what is left.
winpath() {
    [ $# -gt 0 ] || return 1
    if [ -e "$*" ]; then printf '%s\n' "$*"; return 0; fi
    set -- "$(printf '%s' "$*" | tr '\\' /)"
    if [ -e "$1" ]; then printf '%s\n' "$1"; return 0; fi
    case "$1" in /*) winpath_walk / "$1" ;; *) winpath_walk . "$1" || winpath_walk / "$1" ;; esac
}

winpath_walk() {    # $1: an existing folder, $2: what is left of the path
    local dir rest entry name bare
    dir=${1%/}; rest=$2
    while [ "${rest#/}" != "$rest" ]; do rest=${rest#/}; done
    if [ -z "$rest" ]; then printf '%s\n' "${dir:-/}"; return 0; fi
    for entry in "$dir"/* "$dir"/.[!.]* "$dir"/..?*; do
        [ -e "$entry" ] || continue
        name=${entry##*/}; bare=$name
        case "$name" in *\\*) bare=$(printf '%s' "$name" | tr -d '\\') ;; esac
        case "$rest" in
            "$bare"*) winpath_walk "$dir/$name" "${rest#"$bare"}" && return 0 ;;
        esac
    done
    return 1
}
