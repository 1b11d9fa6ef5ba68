#!/bin/sh
# Stand-in for the IIS script that recycles the application pool: on this Mono host the
# application is recycled by touching the Web.config beside this file. AppPool starts it with the
# user, password and domain from the settings, which this host does not need.
touch "$(dirname "$0")/Web.config"
